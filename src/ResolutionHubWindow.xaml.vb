' Lists clash results in a window docked to the right of the primary screen, and while a clash is
' selected it checks once a second whether its two elements' bounding boxes still overlap. The
' constructor stores the document, the results, the isolation handler and its external event.
' LoadClashes then builds one view model per result and fills _clashMap, keyed by the same Id. The
' selection handler and the timer tick both use that map to find the result behind the selected
' row. Selecting a row isolates its pair through the external event, and each tick updates the
' status label and the resolved counter.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports RenraLia.ClashDetective
Imports RenraLia.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Public Class ResolutionHubWindow

    Private _doc As Document
    Private _currentResults As List(Of RenraLia.ClashDetective.ClashResult)
    ''' <summary>
    ''' Keyed by "ElementA-ElementB" id text. If two results share a pair, the later one overwrites
    ''' the earlier in the map, but both rows still appear in the list.
    ''' </summary>
    Private _clashMap As New Dictionary(Of String, RenraLia.ClashDetective.ClashResult)
    Private _isolationHandler As ClashIsolationHandler
    Private _isolationEvent As ExternalEvent

    Private _liveCheckTimer As DispatcherTimer

    Public Sub New(doc As Document, results As List(Of RenraLia.ClashDetective.ClashResult), handler As ClashIsolationHandler, evt As ExternalEvent)
        InitializeComponent()
        _doc = doc
        _currentResults = results
        _isolationHandler = handler
        _isolationEvent = evt

        LoadClashes()
        SetupEngine()

        ' Width comes from the window's own layout. For example, a 1920 px screen and a 400 px
        ' width give Left 1500, a 20 px gap at the right edge. Top 100 and Height of the screen
        ' minus 200 leave 100 px above and below.
        Me.Left = SystemParameters.PrimaryScreenWidth - Me.Width - 20
        Me.Top = 100
        Me.Height = SystemParameters.PrimaryScreenHeight - 200
    End Sub

    Private Sub LoadClashes()
        Dim items As New ObservableCollection(Of ResolutionViewModel)()

        For Each res In _currentResults
            Dim vm As New ResolutionViewModel()
            ' For example, ids 1234 and 5678 give "1234-5678". The selection and timer handlers
            ' look results up by this text.
            vm.Id = res.ElementA_Id.ToString() & "-" & res.ElementB_Id.ToString()
            ' F0 rounds to a whole number, so a distance of 12.6 shows as "Clash 13mm".
            vm.Name = $"Clash {res.Distance:F0}mm"
            vm.Location = "Level 1"
            vm.Distance = res.Distance
            vm.IsResolved = False
            items.Add(vm)
            _clashMap(vm.Id) = res
        Next

        ListClashes.ItemsSource = items
        TxtAssignedCount.Text = items.Count.ToString()
    End Sub

    Private Sub SetupEngine()
        _liveCheckTimer = New DispatcherTimer()
        _liveCheckTimer.Interval = TimeSpan.FromSeconds(1)
        AddHandler _liveCheckTimer.Tick, AddressOf LiveCheck_Tick
        ' Stopping the timer on Closed keeps ticks from reading the document and the labels after
        ' the window is gone.
        AddHandler Closed, Sub(s, ev) _liveCheckTimer.Stop()
        _liveCheckTimer.Start()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub ListClashes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If ListClashes.SelectedItem Is Nothing Then Return

        Dim selectedVm = DirectCast(ListClashes.SelectedItem, ResolutionViewModel)

        If _clashMap.ContainsKey(selectedVm.Id) Then
            Dim result = _clashMap(selectedVm.Id)

            ' Hard Isolate ONLY the two conflicting objects
            Dim clashObjects As New List(Of ElementId) From {result.ElementA_Id, result.ElementB_Id}
            ' The ids must be assigned before Raise, because the handler runs later, when Revit
            ' processes the external event, and reads whatever list it holds then.
            _isolationHandler.ElementIds = clashObjects
            _isolationEvent.Raise()

            TxtCurrentClash.Text = selectedVm.Name
            TxtCurrentStatus.Text = "ACTIVE CONTEXT"
            TxtCurrentStatus.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(0, 122, 204)) ' Blue
        End If
    End Sub

    Private Sub LiveCheck_Tick(sender As Object, e As EventArgs)
        If ListClashes.SelectedItem Is Nothing Then Return

        Dim selectedVm = DirectCast(ListClashes.SelectedItem, ResolutionViewModel)
        ' There is no ContainsKey guard here, because LoadClashes adds every listed Id to the map.
        Dim result = _clashMap(selectedVm.Id)

        Dim elemA = _doc.GetElement(result.ElementA_Id)
        Dim elemB = _doc.GetElement(result.ElementB_Id)

        ' If either element has been deleted, GetElement returns Nothing and the status label
        ' keeps its last text.
        If elemA IsNot Nothing AndAlso elemB IsNot Nothing Then
            Dim bbA = elemA.BoundingBox(Nothing)
            Dim bbB = elemB.BoundingBox(Nothing)

            If bbA Is Nothing OrElse bbB Is Nothing Then Return

            ' Simple Axis-Aligned Bounding Box Check
            Dim isIntersecting As Boolean =
                Not (bbA.Min.X > bbB.Max.X OrElse bbA.Max.X < bbB.Min.X OrElse
                     bbA.Min.Y > bbB.Max.Y OrElse bbA.Max.Y < bbB.Min.Y OrElse
                     bbA.Min.Z > bbB.Max.Z OrElse bbA.Max.Z < bbB.Min.Z)

            If isIntersecting Then
                ' Clearing the flag on a renewed clash lets a later clearance count again.
                If selectedVm.IsResolved Then selectedVm.IsResolved = False
                TxtCurrentStatus.Text = "🔴 CLASHING"
                TxtCurrentStatus.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(255, 68, 68)) ' Red
            Else
                ' The counter rises only on the change to resolved, not on every tick. A pair that
                ' clashes again and is cleared again adds another one. The label is set on every
                ' tick, so a resolved pair selected again shows as resolved.
                TxtCurrentStatus.Text = "✅ RESOLVED"
                TxtCurrentStatus.Foreground = New SolidColorBrush(System.Windows.Media.Color.FromRgb(76, 199, 90)) ' Green
                If Not selectedVm.IsResolved Then
                    selectedVm.IsResolved = True
                    ' Resolution count update
                    Dim resCount As Integer = Integer.Parse(TxtResolvedCount.Text)
                    TxtResolvedCount.Text = (resCount + 1).ToString()
                End If
            End If
        End If
    End Sub

    Private Sub ListClashes_PreviewKeyDown(sender As Object, e As KeyEventArgs)
    End Sub

End Class

Namespace UI
''' <summary>
''' Row state for the clash list. Every setter raises PropertyChanged, even when the value is
''' unchanged, so bound controls refresh on each assignment.
''' </summary>
Public Class ResolutionViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

    Private _id As String
    Public Property Id As String
        Get
            Return _id
        End Get
        Set(value As String)
            _id = value
            OnPropertyChanged(NameOf(Id))
        End Set
    End Property

    Private _name As String
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            OnPropertyChanged(NameOf(Name))
        End Set
    End Property

    Private _location As String
    Public Property Location As String
        Get
            Return _location
        End Get
        Set(value As String)
            _location = value
            OnPropertyChanged(NameOf(Location))
        End Set
    End Property

    Private _distance As Double
    Public Property Distance As Double
        Get
            Return _distance
        End Get
        Set(value As Double)
            _distance = value
            OnPropertyChanged(NameOf(Distance))
        End Set
    End Property

    Private _isResolved As Boolean
    Public Property IsResolved As Boolean
        Get
            Return _isResolved
        End Get
        Set(value As Boolean)
            _isResolved = value
            OnPropertyChanged(NameOf(IsResolved))
        End Set
    End Property

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so setters can run before any binding
    ''' exists.
    ''' </summary>
    Protected Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub
End Class
End Namespace
