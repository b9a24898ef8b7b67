' Lists clash results in a docked Revit pane and keeps checking whether the selected clash is
' still present. InitializeSession stores the document, results, isolation handler and external
' event. LoadClashes then builds one row per result and keys each result by its element-id pair,
' and SetupEngine starts a one-second timer. Selecting a row passes the two element ids to the
' handler and raises the event. Each timer tick re-reads both elements' bounding boxes and
' switches the row between resolved and clashing. Until InitializeSession runs, the null guards
' make loading and selection return early.
Imports Autodesk.Revit.UI
Imports System.Windows
Imports System.Windows.Controls
Imports System.Collections.ObjectModel
Imports RenraLia.UI
Imports RenraLia.ClashDetective
Imports Autodesk.Revit.DB

Partial Public Class QCPanelPage
    Inherits Page
    Implements IDockablePaneProvider

    ''' <summary>
    ''' Shared, so each newly constructed page replaces the one stored before it.
    ''' </summary>
    Public Shared Instance As QCPanelPage
    Private _doc As Document
    Private _currentResults As List(Of ClashResult)
    ''' <summary>
    ''' Keys are "ElementA_Id-ElementB_Id". Two results with the same pair share a key and the later
    ''' one wins, although both rows still appear in the list.
    ''' </summary>
    Private _clashMap As New Dictionary(Of String, ClashResult)
    Private _isolationHandler As ClashIsolationHandler
    Private _isolationEvent As ExternalEvent
    Private _liveCheckTimer As System.Windows.Threading.DispatcherTimer

    Public Sub New()
        InitializeComponent()
        Instance = Me ' Set the instance for ExternalEvent access
    End Sub

    Public Sub SetupDockablePane(data As DockablePaneProviderData) Implements IDockablePaneProvider.SetupDockablePane
        data.FrameworkElement = Me
        data.InitialState = New DockablePaneState()
        data.InitialState.DockPosition = DockPosition.Tabbed
        ' Docks as a tab behind the built-in Project Browser pane.
        data.InitialState.TabBehind = DockablePanes.BuiltInDockablePanes.ProjectBrowser
    End Sub

    ' Called by the QC Suite window's Resolution Hub button
    Public Sub InitializeSession(doc As Document, results As List(Of ClashResult), handler As ClashIsolationHandler, evt As ExternalEvent)
        _doc = doc
        _currentResults = results
        _isolationHandler = handler
        _isolationEvent = evt

        LoadClashes()
        SetupEngine()

        TxtEmptyState.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Rebuilds the rows and clears the map on each call, so a new session keeps no stale keys.
    ''' Every row starts unresolved, and its name rounds the distance to a whole number, so 12.6
    ''' becomes "Clash 13mm".
    ''' </summary>
    Private Sub LoadClashes()
        If _currentResults Is Nothing Then Return

        Dim viewModels As New ObservableCollection(Of ResolutionViewModel)()
        _clashMap.Clear()

        For Each res In _currentResults
            Dim vm As New ResolutionViewModel() With {
                .Id = $"{res.ElementA_Id}-{res.ElementB_Id}",
                .Name = $"Clash {res.Distance:F0}mm",
                .Location = "Level 1",
                .Distance = res.Distance,
                .IsResolved = False
            }
            viewModels.Add(vm)
            _clashMap(vm.Id) = res
        Next

        ListClashes.ItemsSource = viewModels
    End Sub

    Private Sub SetupEngine()
        ' The timer and its Tick handler are created only once, so later sessions reuse them
        ' instead of stacking handlers. Start runs only when the timer is stopped.
        If _liveCheckTimer Is Nothing Then
            _liveCheckTimer = New System.Windows.Threading.DispatcherTimer()
            _liveCheckTimer.Interval = TimeSpan.FromSeconds(1) ' Poll once per second
            AddHandler _liveCheckTimer.Tick, AddressOf LiveCheck_Tick
        End If
        If Not _liveCheckTimer.IsEnabled Then _liveCheckTimer.Start()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            TxtEmptyState.Visibility = System.Windows.Visibility.Visible
            ' The timer keeps running after this. With no items there is no selection, so each
            ' tick returns at its first check.
            ListClashes.ItemsSource = Nothing

            ' Instruct the user to use the native 'X' since the page cannot hide its own pane
            MessageBox.Show("Panel session closed. You can hide this panel using the 'X' on the dock tab or the ribbon button.", "Resolution Hub")
        Catch ex As Exception
            ' Fail silently for UI toggle requests to preserve state
        End Try
    End Sub

    Private Sub ListClashes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If ListClashes.SelectedItem Is Nothing Then Return
        If _doc Is Nothing Then Return

        Dim selected = CType(ListClashes.SelectedItem, ResolutionViewModel)
        If _clashMap.ContainsKey(selected.Id) Then
            Dim res = _clashMap(selected.Id)

            If _isolationHandler IsNot Nothing AndAlso _isolationEvent IsNot Nothing Then
                ' The handler reads these ids when Revit later runs the queued external event, so
                ' they must be set before Raise.
                _isolationHandler.ElementIds = New List(Of ElementId) From {res.ElementA_Id, res.ElementB_Id}
                _isolationEvent.Raise()
            End If

            TxtCurrentClash.Text = selected.Name
            TxtCurrentStatus.Text = "ACTIVE CONTEXT"
            TxtCurrentStatus.Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(74, 144, 226))
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread once per second and only examines the selected row.
    ''' </summary>
    Private Sub LiveCheck_Tick(sender As Object, e As EventArgs)
        If ListClashes.SelectedItem Is Nothing Then Return
        If _doc Is Nothing Then Return

        Dim selected = CType(ListClashes.SelectedItem, ResolutionViewModel)
        If Not _clashMap.ContainsKey(selected.Id) Then Return

        Dim res = _clashMap(selected.Id)

        Try
            Dim eA = _doc.GetElement(res.ElementA_Id)
            Dim eB = _doc.GetElement(res.ElementB_Id)

            ' If either element has been deleted, GetElement gives Nothing and the status shown is
            ' left unchanged.
            If eA IsNot Nothing AndAlso eB IsNot Nothing Then
                ' Passing Nothing requests the model bounding box rather than a view-specific one.
                Dim boxA = eA.BoundingBox(Nothing)
                Dim boxB = eB.BoundingBox(Nothing)

                ' An element with no bounding box also leaves the status unchanged.
                If boxA Is Nothing OrElse boxB Is Nothing Then Return

                ' Axis-Aligned Bounding Box collision check
                Dim intersects = (boxA.Min.X <= boxB.Max.X AndAlso boxA.Max.X >= boxB.Min.X) AndAlso
                                 (boxA.Min.Y <= boxB.Max.Y AndAlso boxA.Max.Y >= boxB.Min.Y) AndAlso
                                 (boxA.Min.Z <= boxB.Max.Z AndAlso boxA.Max.Z >= boxB.Min.Z)

                ' The comparisons are inclusive, so boxes that only touch still count as clashing.
                ' For example, A.Max.X = 5 and B.Min.X = 5 overlap on X. A clash counts as
                ' resolved only when the boxes are apart on at least one axis.
                If Not intersects Then
                    ' No bounding box overlap exists anymore. The clash has been resolved.
                    If Not selected.IsResolved Then
                        selected.IsResolved = True ' Triggers UI strikethrough and greying
                    End If
                    ' Set on every tick, so a resolved clash selected again shows as resolved.
                    TxtCurrentStatus.Text = "RESOLVED"
                    TxtCurrentStatus.Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(46, 204, 113))
                Else
                    ' The bounding boxes still overlap
                    If selected.IsResolved Then selected.IsResolved = False ' refired

                    ' Like the resolved branch, this runs on every tick while the boxes overlap.
                    TxtCurrentStatus.Text = "CLASHING"
                    TxtCurrentStatus.Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(231, 76, 60))
                End If
            End If
        Catch ex As Exception
            ' Model syncing, memory release, or element out of scope. Exit silently and retry on the next tick.
        End Try
    End Sub
End Class
