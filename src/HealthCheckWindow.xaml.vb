' Builds a WPF window that Revit hosts for a document's health-check and clash tools, and shows
' in-window toast notifications. The constructor stores itself in the shared Instance so shared
' code can reach the open window. It then fills the plan, expiry, usage and user labels from
' AuthManager and SubscriptionManager, and locks the clash tab when AppState.IsPro is false. Next
' it wraps an isolation handler bound to the document in a Revit ExternalEvent and applies role
' permissions. ShowStaticNotification always raises an OS-level HUD and adds a toast only when a
' window exists. Toasts are built in code, faded in, and removed after a delay.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports System.Net.Http
Imports Newtonsoft.Json
Imports RenraLia.AuditLogic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.ComponentModel
Imports RenraLia.ClashDetective
Imports System.Runtime.CompilerServices

Partial Public Class HealthCheckWindow
    Inherits Window

    ''' <summary>
    ''' Holds the most recently constructed window, because each constructor call overwrites it;
    ''' ShowStaticNotification reads it to reach the UI from shared code.
    ''' </summary>
    Public Shared Instance As HealthCheckWindow

    ' --- INTERNAL STATE ---
    Private _doc As Document
    Private _auditReport As AuditReport
    Private _categoryMap As Dictionary(Of String, String)
    ' Secret code of the backend project the user works in, known once a sync is granted for it.
    Private _currentProjectSecretCode As String

    ' --- CLASH TEST STATE ---
    Private _currentTest As ClashTest
    Private _currentResults As List(Of ClashResult)

    ' --- SMART & ISOLATION LOGIC ---
    Private _smartLogic As New SmartClashLogic()

    ' --- REALTIME NOTIFICATIONS ---
    Private _notifTimer As DispatcherTimer

    ' --- ISOLATION & VISUALIZATION ---
    Private _isolationHandler As ClashIsolationHandler
    ''' <summary>
    ''' Revit runs _isolationHandler through this event in its own API context, so UI code raises
    ''' the event instead of editing the document from the window.
    ''' </summary>
    Private _isolationEvent As ExternalEvent
    Private _selectedClash As ClashResult = Nothing

    ' --- BUBBLE NOTIFICATION SYSTEM ---
    Public Shared Sub ShowStaticNotification(title As String, message As String, type As String)
        ' The HUD is shown whether or not a window exists; the toast is added only when Instance
        ' is set. Dispatcher.Invoke moves that call onto the window's UI thread, because callers
        ' may be on another thread, and any exception from either step is swallowed.
        Try
            ' 1. OS-LEVEL HUD (Critical System Alert fallback for closed window)
            NotificationHud.ShowHud(title, message, type)

            ' 2. APP-LEVEL TOAST (If window exists)
            If Instance IsNot Nothing Then
                Instance.Dispatcher.Invoke(Sub() Instance.ShowNotification(title, message, type))
            End If
        Catch
            ' Fallback or silent failure if UI is closing
        End Try
    End Sub

    Public Sub ShowNotification(title As String, message As String, type As String)
        Try ' Safety wrapper to prevent startup crashes
            Dim accentBrush As Brush = Brushes.Gray
            ' Matching ignores case, so "Warning" gets orange; any unlisted type keeps gray. A
            ' Nothing type throws here and is caught below.
            Select Case type.ToLower()
                Case "error", "danger" : accentBrush = Brushes.Crimson
                Case "warning" : accentBrush = Brushes.Orange
                Case "success" : accentBrush = Brushes.SeaGreen
                Case "info" : accentBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(74, 144, 226))
            End Select

            Dim toast As New Border()
            toast.Style = CType(Resources("ToastStyle"), Style)
            toast.Opacity = 0


            Dim container As New System.Windows.Controls.Grid()
            ' The first column, 4 units wide, holds the accent strip, and the second column takes
            ' the remaining width for the text.
            container.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(4)})
            container.ColumnDefinitions.Add(New ColumnDefinition())

            Dim acc As New Border() With {.Background = accentBrush, .CornerRadius = New CornerRadius(4, 0, 0, 4)}
            container.Children.Add(acc)

            Dim sp As New StackPanel() With {.Margin = New Thickness(10, 0, 0, 0)}
            sp.Children.Add(New TextBlock() With {.Text = title.ToUpper(), .FontWeight = FontWeights.Bold, .Foreground = Brushes.White, .FontSize = 10})
            sp.Children.Add(New TextBlock() With {.Text = message, .Foreground = Brushes.LightGray, .FontSize = 12, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 5, 0, 0)})

            container.Children.Add(sp)
            System.Windows.Controls.Grid.SetColumn(sp, 1)
            toast.Child = container

            ' Inserting at index 0 puts the newest toast first in the container.
            ToastContainer.Children.Insert(0, toast)
            Dim anim As New DoubleAnimation(1, TimeSpan.FromMilliseconds(400))
            toast.BeginAnimation(OpacityProperty, anim)

            ' The delay continues on a background thread, so the fade-out is marshalled back to
            ' the UI dispatcher. The 400 ms fade-in runs during the delay. The fade-out starts at
            ' about 4 s, and Completed removes the toast at about 4.6 s.
            Task.Delay(4000).ContinueWith(Sub()
                                              Application.Current.Dispatcher.Invoke(Sub()
                                                                                        Dim fout As New DoubleAnimation(0, TimeSpan.FromMilliseconds(600))
                                                                                        AddHandler fout.Completed, Sub() ToastContainer.Children.Remove(toast)
                                                                                        toast.BeginAnimation(OpacityProperty, fout)
                                                                                    End Sub)
                                          End Sub)

        Catch ex As Exception
            ' Don't let notifications crash the app
            Debug.WriteLine("Toast Error: " & ex.Message)
        End Try
    End Sub

    ' --- PROMO ---
    Private Sub LaunchPromo()
        Dim promo As New PromoWindow()
        promo.Owner = Me
        ' ShowDialog blocks until the promo closes; setting Owner makes this window its owner.
        promo.ShowDialog()
    End Sub

    Public Sub New(doc As Document)
        InitializeComponent()
        ' Instance is set right after InitializeComponent, so notifications raised during the rest
        ' of construction already reach this window.
        Instance = Me ' Singleton Access

        ' 1. Initialize Logic
        _doc = doc

        ' 2. Portal Info Injection
        TxtCurrentDate.Text = DateTime.Now.ToString("MMMM dd, yyyy")

        ' --- LICENSE VISUALS ---
        If AuthManager.CurrentUser IsNot Nothing Then
            ' Logged In
            Dim planStr = AuthManager.CurrentUser.CurrentPlan.ToUpper()
            LblPlanInfo.Text = planStr & " PLAN"

            ' The plan is upper-cased first, so any plan name containing "free" in any case turns
            ' orange; every other plan is green.
            If planStr.Contains("FREE") Then
                LblPlanInfo.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(243, 156, 18)) ' Orange
            Else
                LblPlanInfo.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(46, 204, 113)) ' Green
            End If

            ' Expiry
            Dim days = SubscriptionManager.DaysRemaining
            LblExpiryInfo.Text = $"{days} Days Left"

            ' Usage
            Dim clashCap = SubscriptionManager.MaxVisibleClashes
            ' Integer.MaxValue marks an unlimited cap and shows "Enterprise Access"; a cap of 50
            ' shows "Clash Cap: 50".
            If clashCap = Integer.MaxValue Then
                LblUsageInfo.Text = "Enterprise Access"
            Else
                LblUsageInfo.Text = $"Clash Cap: {clashCap}"
            End If

            ' Logged In User
            TxtLoggedInUser.Text = $"{AuthManager.CurrentUser.Email} | Ends: {SubscriptionManager.LicenseExpiryDate}"
        Else
            ' Guest / Trial
            LblPlanInfo.Text = "TRIAL MODE"
            LblExpiryInfo.Text = "--"
            LblUsageInfo.Text = "Limited Features"
            TxtLoggedInUser.Text = "Not Logged In"
        End If

        ' LOCK FOR GUEST
        If Not AppState.IsPro Then
            ' This check is separate from the login branch, so logged-in users also get the tab
            ' locked whenever IsPro is false.
            TabClashManager.Header = "CONFLICT FINDER (LOCKED)"
            TabClashManager.IsEnabled = False
        End If

        ' 3. Event Handlers
        AddHandler Me.Loaded, AddressOf Window_Loaded

        ' 4. Initialize Isolation & Visualization
        _isolationHandler = New ClashIsolationHandler()
        ' The target document is assigned before the event is created, so the handler has it when
        ' the event is first raised.
        _isolationHandler.TargetDocument = _doc
        _isolationEvent = ExternalEvent.Create(_isolationHandler)

        ' 5. Apply RBAC (Role-Based Access Control)
        EnforceRolePermissions()


        ' 6. Welcome Notification
        ShowNotification("Welcome", "Albevex QC Engine is active.", "info")
    End Sub

    ' --- HELPER: Populate Manual Setup Categories ---
    Private Sub PopulateManualCategories()
        Dim cats As Categories = _doc.Settings.Categories
        Dim filteredCats As New List(Of Category)

        ' Keeps only model categories that allow bound parameters and drops every other category
        ' type.
        For Each c As Category In cats
            ' Filter: Model categories that allow bound parameters
            If c.AllowsBoundParameters AndAlso c.CategoryType = CategoryType.Model Then
                filteredCats.Add(c)
            End If
        Next

        ' Sorted by Name. The same list instance backs both ListCatA and ListCatB, so the two
        ' lists show identical items in identical order.
        Dim sortedCats = filteredCats.OrderBy(Function(x) x.Name).ToList()

        ListCatA.ItemsSource = sortedCats
        ListCatB.ItemsSource = sortedCats
    End Sub

End Class
