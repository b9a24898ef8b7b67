Imports RenraLia
Imports RenraLia.ClashDetective
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing

''' <summary>
''' Exercises SmartClashLogic's scans, grouping, fix suggestions and heatmap, and the HTML report
''' exporter. It also covers ClashLogic's hard, soft, duplicate and linked queries and the live
''' updater's registration, each on a small in-memory document. Box places a family instance by
''' centre and size, and the wall, duct and pipe models come from DuctThroughWall and AddPipe.
''' </summary>
Public Class ClashTests
    ''' <summary>
    ''' Places a family instance of the given category with its box of the given size around center.
    ''' For example, centre z 10.5 with height 1 spans z 10 to 11.
    ''' </summary>
    Private Shared Function Box(doc As Document, name As String, cat As BuiltInCategory, center As XYZ, size As XYZ) As FamilyInstance
        Return doc.Add(New FamilyInstance(name, cat, center, size))
    End Function

    <Fact>
    Public Sub InterdisciplinaryScanReportsTheDuctAndNotWallAgainstWall()
        Dim wall As Wall = Nothing, duct As Duct = Nothing
        Dim doc = DuctThroughWall(wall, duct)
        doc.Add(New Wall("Cross Wall", New XYZ(10, -5, 0), New XYZ(10, 5, 0), 0.5, 10))

        ' The cross wall at x = 10 overlaps the first wall, yet Single holds. The
        ' interdisciplinary scan therefore reports the duct against the wall and not the
        ' wall-against-wall pair.
        Dim result = New SmartClashLogic().RunSmartInterdisciplinaryScan(doc).Single()

        Assert.Equal({duct.Id, wall.Id}, {result.ElementA_Id, result.ElementB_Id})
    End Sub

    <Fact>
    Public Sub SelfAuditAndDeepScansRunTheirCategorySets()
        Dim doc As New Document()
        Dim w1 = doc.Add(New Wall("W1", New XYZ(0, 0, 0), New XYZ(20, 0, 0), 0.5, 10))
        Dim w2 = doc.Add(New Wall("W2", New XYZ(10, -5, 0), New XYZ(10, 5, 0), 0.5, 10))
        doc.Add(New Floor("Slab", New XYZ(40, 0, 0), New XYZ(60, 20, 1)))
        ' Riser runs at z −5, below the slab's z 0 to 1, while Drop at z 0.5 passes through the
        ' slab. A deep count of 4 fits both orders of the walls plus both orders of Drop and Slab.
        doc.Add(New Duct("Riser", New XYZ(50, 10, -5), New XYZ(50, 10.001, -5), 1, Nothing))
        doc.Add(New Duct("Drop", New XYZ(50, 5, 0.5), New XYZ(50, 15, 0.5), 1, Nothing))

        Dim self = New SmartClashLogic().RunSelfAuditScan(doc)
        Dim deep = New SmartClashLogic().RunDeepFullScan(doc)

        ' Both orders of the crossing walls; floors are not in the self-audit set.
        Assert.Equal(2, self.Count)
        Assert.All(self, Sub(r) Assert.Contains(r.ElementA_Id, {w1.Id, w2.Id}))
        Assert.Equal(4, deep.Count)
    End Sub

    <Fact>
    Public Sub GroupingUsesLevelAndSystemOrCategoryAndSkipsMissingElements()
        Dim wall As Wall = Nothing, duct As Duct = Nothing
        Dim doc = DuctThroughWall(wall, duct)
        Dim level = doc.Add(New Level("L1"))
        wall.LevelId = level.Id
        duct.LevelId = level.Id
        Dim pipe = AddPipe(doc, 5)
        pipe.MEPSystem = Nothing
        Dim clashes = {
            New ClashResult With {.ElementA_Id = duct.Id, .ElementB_Id = wall.Id},
            New ClashResult With {.ElementA_Id = wall.Id, .ElementB_Id = duct.Id},
            New ClashResult With {.ElementA_Id = pipe.Id, .ElementB_Id = wall.Id},
            New ClashResult With {.ElementA_Id = New ElementId(99999), .ElementB_Id = wall.Id}}.ToList()

        ' Groups follow element A. Clash 0 takes the duct's system Supply Air, clash 1 the wall's
        ' category Walls, and clash 2's bare pipe falls to Unknown Level - General. Clash 3, whose
        ' A is not in the document, gets no group and keeps a null GroupName.
        Dim groups = New SmartClashLogic(doc).AutoGroupClashes(clashes)

        Assert.Equal({"L1 - Supply Air", "L1 - Walls", "Unknown Level - General"}, groups.Select(Function(g) g.Name))
        Assert.All(groups, Sub(g) Assert.Equal(1, g.Count))
        Assert.Null(clashes(3).GroupName)
    End Sub

    <Fact>
    Public Sub FixSuggestionMovesTheShorterWayWithTheExtraTenthOfAFoot()
        Dim doc As New Document()
        Dim a = Box(doc, "A", BuiltInCategory.OST_DuctCurves, New XYZ(0, 0, 10.5), New XYZ(1, 1, 1))
        Dim above = Box(doc, "Above", BuiltInCategory.OST_StructuralFraming, New XYZ(0, 0, 11.25), New XYZ(1, 1, 1.5))
        Dim below = Box(doc, "Below", BuiltInCategory.OST_StructuralFraming, New XYZ(0, 0, 9.6), New XYZ(1, 1, 1.2))
        Dim logic As New SmartClashLogic(doc)

        Dim down As New ClashResult With {.ElementA_Id = a.Id, .ElementB_Id = above.Id}
        ' A spans z 10 to 11 and Above starts at 10.5, a 0.5 ft overlap shown as 152.4 mm. Moving
        ' down needs 0.5 ft against 2 ft up, and the vector adds 0.1 ft, giving −0.6.
        logic.AnalyzeFixes(down)
        Assert.Equal($"Move DOWN {152.4:F1}mm", down.SuggestedFix)
        Assert.Equal(-0.6, down.SuggestedFixVector.Z, 9)

        Dim up As New ClashResult With {.ElementA_Id = a.Id, .ElementB_Id = below.Id}
        ' Below ends at 10.2, a 0.2 ft overlap or 61.0 mm. Moving up needs 0.2 ft against 2 ft
        ' down, so the vector is 0.2 + 0.1 = 0.3.
        logic.AnalyzeFixes(up)
        Assert.Equal($"Move UP {0.2 * 304.8:F1}mm", up.SuggestedFix)
        Assert.Equal(0.3, up.SuggestedFixVector.Z, 9)
    End Sub

    <Fact>
    Public Sub HeatmapCountsBothElementsOfEachClash()
        Dim a = New ElementId(1), b = New ElementId(2), c = New ElementId(3)
        ' Element a sits in both clashes and counts 2, while b and c each count 1.
        Dim heat = New SmartClashLogic().GetHeatmapData({New ClashResult With {.ElementA_Id = a, .ElementB_Id = b}, New ClashResult With {.ElementA_Id = a, .ElementB_Id = c}}.ToList())
        Assert.Equal(2, heat(a))
        Assert.Equal(1, heat(b))
        Assert.Equal(1, heat(c))
    End Sub

    <Fact>
    Public Sub HtmlReportHasACardPerResolvableClashWithItsDiagnosis()
        Dim doc As New Document() With {.Title = "Hall & <Annex>"}
        Dim w1 = doc.Add(New Wall("Wall <One>", New XYZ(0, 0, 0), New XYZ(20, 0, 0), 0.5, 10))
        Dim w2 = doc.Add(New Wall("Wall Two", New XYZ(10, -5, 0), New XYZ(10, 5, 0), 0.5, 10))
        Dim beam = Box(doc, "Beam", BuiltInCategory.OST_StructuralFraming, New XYZ(5, 0, 9), New XYZ(1, 1, 1))
        Dim pipe = AddPipe(doc, 3)
        Dim clashes = {
            New ClashResult With {.Name = "Clash-1", .ElementA_Id = w1.Id, .ElementB_Id = w2.Id, .Distance = 10},
            New ClashResult With {.Name = "Clash-2", .ElementA_Id = beam.Id, .ElementB_Id = w1.Id, .Distance = 20},
            New ClashResult With {.Name = "Clash-3", .ElementA_Id = pipe.Id, .ElementB_Id = w1.Id, .Distance = 30},
            New ClashResult With {.Name = "Clash-4", .ElementA_Id = New ElementId(99999), .ElementB_Id = w1.Id, .Distance = 40}}.ToList()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "report_" & Guid.NewGuid().ToString("N"))).FullName
        ' Only clash_1.png exists, so only the first card may link an image; the file's content
        ' does not matter.
        File.WriteAllBytes(Path.Combine(folder, "clash_1.png"), {1})
        Dim report = Path.Combine(folder, "report.html")

        Assert.True(ClashReportExporter.ExportToHtml(clashes, doc, report))

        Dim html = File.ReadAllText(report)
        ' Clash-4's element A is not in the document, so it gets no card. The total still counts
        ' 4, and the mean distance (10 + 20 + 30 + 40) / 4 = 25.0 mm includes it.
        Assert.Equal(3, html.Split({"<div class='clash-card'>"}, StringSplitOptions.None).Length - 1)
        Assert.DoesNotContain("Clash-4", html)
        Assert.Contains("<div class='stat-value'>4</div>", html)
        Assert.Contains($"{25.0:F1} mm", html)
        ' The three diagnoses asserted here come from wall against wall, beam against wall and
        ' pipe against wall.
        Assert.Contains("Wall Intersection", html)
        Assert.Contains("Structural Conflict", html)
        Assert.Contains("MEP Clash", html)
        Assert.Contains("<img src='clash_1.png'", html)
        Assert.DoesNotContain("clash_2.png", html)
        ' The title and element names are HTML-escaped, so the raw <One> must not appear.
        Assert.Contains("Hall &amp; &lt;Annex&gt;", html)
        Assert.Contains("Wall &lt;One&gt;", html)
        Assert.DoesNotContain("<One>", html)
    End Sub

    <Fact>
    Public Sub HardSoftAndDuplicateQueries()
        Dim wall As Wall = Nothing, duct As Duct = Nothing
        Dim doc = DuctThroughWall(wall, duct)
        ' Near and Far at z 8 stay clear of the duct at z 5. Near's face is 0.3 ft from the wall,
        ' inside the 0.5 ft tolerance, and Far's is 2 ft away.
        Dim near = doc.Add(New Pipe("Near", New XYZ(0, 0.65, 8), New XYZ(10, 0.65, 8), 0.2, Nothing))
        doc.Add(New Pipe("Far", New XYZ(0, 2.35, 8), New XYZ(10, 2.35, 8), 0.2, Nothing))
        Dim chairs = Enumerable.Range(1, 3).Select(Function(i) Box(doc, "Chair", BuiltInCategory.OST_Furniture, New XYZ(30, 30, 0), New XYZ(1, 1, 1))).ToList()

        Assert.Equal({wall}, ClashLogic.GetHardClashes(doc, duct))
        Assert.Equal({duct, near}, ClashLogic.GetSoftClashes(doc, wall, 0.5).Cast(Of MEPCurve)())
        ' Three chairs share one position and size; the first is kept and the two later ones are
        ' reported.
        Assert.Equal({chairs(1), chairs(2)}, ClashLogic.GetDuplicateElements(doc).Cast(Of FamilyInstance)())
    End Sub

    <Fact>
    Public Sub LinkedClashesGoThroughTheLinkTransform()
        Dim linkDoc As New Document()
        Dim linkedWall = linkDoc.Add(New Wall("Linked Wall", New XYZ(0, 0, 0), New XYZ(20, 0, 0), 0.5, 10))
        Dim doc As New Document()
        Dim link = doc.Add(New RevitLinkInstance("Structure.rvt", linkDoc, Transform.CreateTranslation(New XYZ(100, 0, 0))))
        Dim crossing = doc.Add(New Duct("Crossing", New XYZ(105, -5, 5), New XYZ(105, 5, 5), 1, Nothing))
        Dim untransformed = doc.Add(New Duct("Untransformed", New XYZ(5, -5, 5), New XYZ(5, 5, 5), 1, Nothing))

        ' The link moves the wall 100 ft along X to span x 100 to 120. The duct at x = 105 hits
        ' it, while the one at x = 5, which would meet only the untranslated wall, finds nothing.
        Assert.Equal({linkedWall.Id}, ClashLogic.GetLinkedClashes(doc, crossing, link))
        Assert.Empty(ClashLogic.GetLinkedClashes(doc, untransformed, link))
    End Sub

    <Fact>
    Public Sub LiveUpdaterRegistersWithItsTriggers()
        Dim app As New Autodesk.Revit.UI.UIControlledApplication(New AddInId(Guid.NewGuid()))
        ' Registration lives in the shared UpdaterRegistry, so Finally unregisters it even when an
        ' assertion fails.
        ClashAvoidanceUpdater.Register(app)
        Try
            Dim id = New ClashAvoidanceUpdater(app.ActiveAddInId).GetUpdaterId()
            Assert.True(UpdaterRegistry.IsUpdaterRegistered(id))
            Assert.Equal({"Geometry", "ElementAddition", "Any"}, UpdaterRegistry.GetTriggers(id).Select(Function(t) t.Item2.Name))
        Finally
            ClashAvoidanceUpdater.Unregister(app)
        End Try
    End Sub
End Class
