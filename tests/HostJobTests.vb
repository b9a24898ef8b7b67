Imports RenraLia
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Mechanical

''' <summary>
''' Runs ClashIsolationHandler through ExternalEvent in its isolate and FBX export modes, and runs
''' ShowPanelCommand against a registered dockable pane. The assertions right after Raise expect the
''' handler to have finished by then.
''' </summary>
Public Class HostJobTests
    ''' <summary>
    ''' A pane provider that configures nothing, enough to register the QC pane.
    ''' </summary>
    Private Class EmptyPane
        Implements IDockablePaneProvider

        Public Sub SetupDockablePane(data As DockablePaneProviderData) Implements IDockablePaneProvider.SetupDockablePane
        End Sub
    End Class

    <Fact>
    Public Sub IsolationSwitchesTo3DIsolatesSelectsAndBoxesThePair()
        Dim wall As Wall = Nothing, duct As Duct = Nothing
        Dim doc = DuctThroughWall(wall, duct)
        doc.ActiveView = doc.Add(New View("LEVEL 1"))
        Dim view3d = doc.Add(New View3D("{3D}"))
        Dim uiApp As New UIApplication(doc)
        ' The active view starts as a plan, so the switch to the 3D view can be checked.
        Dim handler As New ClashIsolationHandler() With {.TargetDocument = doc, .ElementIds = New List(Of ElementId) From {duct.Id, wall.Id}}

        ExternalEvent.Create(handler).Raise()

        Assert.Same(view3d, doc.ActiveView)
        Assert.Equal({duct.Id, wall.Id}, view3d.GetIsolatedElementIds())
        Assert.Equal({duct.Id, wall.Id}, uiApp.ActiveUIDocument.Selection.GetElementIds())
        Assert.True(view3d.IsSectionBoxActive)
        Dim box = view3d.GetSectionBox()
        ' The pair's bounds are x 0 to 20, y −5 to 5 and z 0 to 10. Padding each side by 3 ft
        ' gives −3 to 23, −8 to 8 and −3 to 13.
        Assert.Equal({-3.0, -8.0, -3.0, 23.0, 8.0, 13.0}, {box.Min.X, box.Min.Y, box.Min.Z, box.Max.X, box.Max.Y, box.Max.Z})
        Assert.True(handler.IsolationCompleted)
    End Sub

    <Fact>
    Public Sub FbxExportWritesTheFileAndRollsBackItsViewChanges()
        Dim wall As Wall = Nothing, duct As Duct = Nothing
        Dim doc = DuctThroughWall(wall, duct)
        ' The view starts with its section box on and the duct temporarily isolated, and both must
        ' still be in place after the export.
        Dim view3d = doc.Add(New View3D("{3D}") With {.IsSectionBoxActive = True})
        view3d.IsolateElementsTemporary({duct.Id})
        doc.ActiveView = view3d
        Dim uiApp As New UIApplication(doc)
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "fbx_" & Guid.NewGuid().ToString("N"))).FullName
        Dim handler As New ClashIsolationHandler() With {.TargetDocument = doc, .Mode = ClashIsolationHandler.HandlerMode.ExportFBX, .ExportPath = Path.Combine(folder, "model.fbx")}

        ExternalEvent.Create(handler).Raise()

        Assert.True(handler.ExportSuccess)
        Assert.True(File.Exists(Path.Combine(folder, "model.fbx")))
        Assert.True(view3d.IsSectionBoxActive)
        Assert.True(view3d.IsTemporaryHideIsolateActive())
        Assert.Equal(ViewDetailLevel.Coarse, view3d.DetailLevel)
    End Sub

    <Fact>
    Public Sub WithoutA3DViewNothingIsExported()
        Dim doc As New Document()
        doc.ActiveView = doc.Add(New View("LEVEL 1"))
        Dim uiApp As New UIApplication(doc)
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "fbx_" & Guid.NewGuid().ToString("N"))).FullName
        ' ExportSuccess starts True, so the test shows the handler clears it when no 3D view
        ' exists. The empty folder shows nothing was written.
        Dim handler As New ClashIsolationHandler() With {.TargetDocument = doc, .Mode = ClashIsolationHandler.HandlerMode.ExportFBX, .ExportPath = Path.Combine(folder, "model.fbx"), .ExportSuccess = True}

        ExternalEvent.Create(handler).Raise()

        Assert.False(handler.ExportSuccess)
        Assert.Empty(Directory.GetFiles(folder))
    End Sub

    <Fact>
    Public Sub SidePanelCommandShowsThenHidesThePaneAndLogsOnlyTheOpening()
        SignIn("pro@test.example")
        Dim paneId As New DockablePaneId(New Guid("D7D5D1D3-1D2D-4D5D-8D7D-9D0D1D2D3D4D"))
        ' The pane registry is shared for the whole run, so the pane is registered only once.
        If Not DockablePane.Registered.ContainsKey(paneId.Guid) Then
            Call New UIControlledApplication(New AddInId(Guid.NewGuid())).RegisterDockablePane(paneId, "QC Panel", New EmptyPane())
        End If
        Dim uiApp As New UIApplication(New Document())
        ' A count of 0 makes WaitFor return at once with the log_activity posts so far.
        Dim before = WaitFor("log_activity", 0).Count
        Dim message As String = ""

        Assert.Equal(Result.Succeeded, New ShowPanelCommand().Execute(New ExternalCommandData(uiApp), message, New ElementSet()))
        Assert.True(uiApp.GetDockablePane(paneId).IsShown())
        Dim logged = WaitFor("log_activity", before + 1)
        Assert.Equal("panel_opened", CStr(logged.Last()("action_type")))

        Call New ShowPanelCommand().Execute(New ExternalCommandData(uiApp), message, New ElementSet())
        Assert.False(uiApp.GetDockablePane(paneId).IsShown())
        ' The second run hides the pane. The pause gives any background post time to arrive, and
        ' the count must stay at one more than before.
        Threading.Thread.Sleep(300)
        Assert.Equal(before + 1, WaitFor("log_activity", 0).Count)
    End Sub
End Class
