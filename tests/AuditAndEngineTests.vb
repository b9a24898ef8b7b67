Imports RenraLia
Imports RenraLia.ClashDetective

''' <summary>
''' Builds small documents in memory and checks what AuditLogic.RunFullAudit and ClashEngine.RunTest
''' report. The audit checks cover each finding and the score. The clash checks cover hard clashes
''' with their overlap, joined pairs left out, clearance within a tolerance, and a test fed by the
''' current selection. Most clash cases reuse the wall-and-duct model from DuctThroughWall.
''' </summary>
Public Class AuditAndEngineTests
    ''' <summary>
    ''' Adds a view to the document and gives it a sheet number parameter only when sheet is not
    ''' Nothing. When template is True it marks the view as templated by pointing ViewTemplateId at
    ''' element 1.
    ''' </summary>
    Private Shared Function PlanView(doc As Document, name As String, sheet As String, template As Boolean) As View
        Dim v = doc.Add(New View(name))
        If sheet IsNot Nothing Then v.Parameters.Add(New Parameter(BuiltInParameter.VIEWER_SHEET_NUMBER, sheet))
        If template Then v.ViewTemplateId = New ElementId(1)
        Return v
    End Function

    <Fact>
    Public Sub FullAuditReportsEachFindingAndScoresThem()
        Dim doc As New Document()
        PlanView(doc, "LEVEL 1", "A101", True)
        ' This stray view is expected in each of the unused, no-template and naming lists. The
        ' LEVEL 1 view on sheet A101 with a template appears in none of them.
        Dim stray = PlanView(doc, "Level 2 Copy", "---", False)
        doc.Add(New View("template")).IsTemplate = True
        Dim cad = doc.Add(New ImportInstance())
        ' The linked import, the ordinary family and the dimension without an override are
        ' controls that the report must leave out.
        doc.Add(New ImportInstance() With {.IsLinked = True})
        Dim inPlace = doc.Add(New Family() With {.IsInPlace = True})
        doc.Add(New Family())
        Dim liar = doc.Add(New Dimension() With {.ValueOverride = "EQ"})
        doc.Add(New Dimension())
        doc.Warnings.Add(New FailureMessage("Walls overlap", cad.Id))
        doc.Warnings.Add(New FailureMessage("Room not enclosed"))
        doc.Add(New FamilyInstance("Chair", BuiltInCategory.OST_Furniture, New XYZ(1, 1, 0), New XYZ(1, 1, 1)))
        ' It has the same family, category, centre and size as the chair before it, so only this
        ' later copy is expected as the duplicate.
        Dim copy = doc.Add(New FamilyInstance("Chair", BuiltInCategory.OST_Furniture, New XYZ(1, 1, 0), New XYZ(1, 1, 1)))

        Dim report = AuditLogic.RunFullAudit(doc)

        Assert.Equal({stray}, report.UnusedViews)
        Assert.Equal({stray}, report.NoTemplateViews)
        Assert.Equal({stray}, report.NamingViolations)
        Assert.Equal({cad}, report.ImportedCAD)
        Assert.Equal({inPlace}, report.InPlaceFamilies)
        Assert.Equal({liar}, report.FakeDimensions)
        Assert.Equal({copy}, report.Duplicates.Cast(Of FamilyInstance)())
        ' A warning with no element carries InvalidElementId. The score assertion that follows
        ' expects the 88.55 total rounded to 89.
        Assert.Equal({cad.Id, ElementId.InvalidElementId}, report.Warnings.Select(Function(w) w.FailingId))
        ' 100 - 0.2 (warnings) - 5 (CAD) - 2 (in-place) - 2 (dimension) - 0.25 (view) - 2 (duplicate) = 88.55
        Assert.Equal(89, report.Score)
    End Sub

    <Fact>
    Public Sub HardTestReportsTheDuctThroughTheWallWithItsOverlap()
        Dim wall As Wall = Nothing, duct As Autodesk.Revit.DB.Mechanical.Duct = Nothing
        Dim doc = DuctThroughWall(wall, duct)
        AddPipe(doc, 50)
        Dim test As New ClashTest("Hard")
        ' Side A covers ducts and pipes, but the pipe at x = 50 lies outside the wall's x range of
        ' 0 to 20. Only the duct clashes, so Single holds.
        test.SelectionA.CategoryIds.AddRange({New ElementId(BuiltInCategory.OST_DuctCurves), New ElementId(BuiltInCategory.OST_PipeCurves)})
        test.SelectionB.CategoryIds.Add(New ElementId(BuiltInCategory.OST_Walls))

        Dim result = New ClashEngine(doc).RunTest(test).Single()

        Assert.Equal(duct.Id, result.ElementA_Id)
        Assert.Equal(wall.Id, result.ElementB_Id)
        Assert.Equal("Clash-1", result.Name)
        ' The duct's 1 ft square section crosses the 0.5 ft thick wall, a 1 × 0.5 × 1 = 0.5 ft³
        ' box. Its cube root, about 0.7937 ft, times 304.8 gives about 241.9 mm.
        Assert.Equal(OverlapMm(1 * 0.5 * 1), result.Distance, 6)
        ' With nothing chosen for B the test finds nothing.
        test.SelectionB.CategoryIds.Clear()
        Assert.Empty(New ClashEngine(doc).RunTest(test))
    End Sub

    <Fact>
    Public Sub HardTestSkipsJoinedPairs()
        Dim wall As Wall = Nothing, duct As Autodesk.Revit.DB.Mechanical.Duct = Nothing
        Dim doc = DuctThroughWall(wall, duct)
        ' Once the duct and wall are joined, the engine must not report them, even though their
        ' boxes still overlap.
        JoinGeometryUtils.JoinGeometry(doc, duct, wall)
        Dim test As New ClashTest("Hard")
        test.SelectionA.CategoryIds.Add(New ElementId(BuiltInCategory.OST_DuctCurves))
        test.SelectionB.CategoryIds.Add(New ElementId(BuiltInCategory.OST_Walls))

        Assert.Empty(New ClashEngine(doc).RunTest(test))
    End Sub

    <Fact>
    Public Sub ClearanceTestReportsElementsWithinTheTolerance()
        Dim doc As New Document()
        Dim wall = doc.Add(New Wall("Wall", New XYZ(0, 0, 0), New XYZ(20, 0, 0), 0.5, 10))
        ' Pipes run along X, 0.3 ft and 2 ft clear of the wall face.
        Dim near = doc.Add(New Autodesk.Revit.DB.Plumbing.Pipe("Near", New XYZ(0, 0.65, 5), New XYZ(10, 0.65, 5), 0.2, Nothing))
        doc.Add(New Autodesk.Revit.DB.Plumbing.Pipe("Far", New XYZ(0, 2.35, 5), New XYZ(10, 2.35, 5), 0.2, Nothing))
        ' Near's outer face at y 0.55 is 0.3 ft from the wall face at 0.25, within the 0.5 ft
        ' tolerance, while Far's face at 2.25 is 2 ft away. IgnoreSameFile starts off because the
        ' pipes and the wall share one document.
        Dim test As New ClashTest("Clearance") With {.Type = ClashType.Clearance, .Tolerance = 0.5, .IgnoreSameFile = False}
        test.SelectionA.CategoryIds.Add(New ElementId(BuiltInCategory.OST_PipeCurves))
        test.SelectionB.CategoryIds.Add(New ElementId(BuiltInCategory.OST_Walls))

        Dim result = New ClashEngine(doc).RunTest(test).Single()

        Assert.Equal(near.Id, result.ElementA_Id)
        Assert.Equal(wall.Id, result.ElementB_Id)
        ' The reported distance is the tolerance itself, 0.5, not the measured 0.3 ft gap.
        Assert.Equal(0.5, result.Distance)
        ' With IgnoreSameFile on, pairs from one document are skipped.
        test.IgnoreSameFile = True
        Assert.Empty(New ClashEngine(doc).RunTest(test))
    End Sub

    <Fact>
    Public Sub CurrentSelectionFeedsATest()
        Dim wall As Wall = Nothing, duct As Autodesk.Revit.DB.Mechanical.Duct = Nothing
        Dim doc = DuctThroughWall(wall, duct)
        doc.SelectedIds = New List(Of ElementId) From {duct.Id}
        Dim test As New ClashTest("Selection")
        ' With UseCurrentSelection on and no categories, side A comes only from doc.SelectedIds,
        ' which here holds just the duct.
        test.SelectionA.UseCurrentSelection = True
        test.SelectionB.CategoryIds.Add(New ElementId(BuiltInCategory.OST_Walls))

        Assert.Equal(duct.Id, New ClashEngine(doc).RunTest(test).Single().ElementA_Id)
    End Sub
End Class
