' Groups clash results into level-and-system zones, proposes a vertical move for a clash pair,
' counts clashes per element, and runs three preset category scans through ClashEngine. Element
' lookups go through the shared _doc field, which the Document constructor or any scan method
' sets, so after the parameterless constructor a scan must run before grouping or fix analysis.
' Scans produce ClashResult items that the other methods then annotate or count.
Imports Autodesk.Revit.DB

Namespace ClashDetective
    Public Class SmartClashLogic
        Private _doc As Document
        Public Sub New()
        End Sub
        Public Sub New(doc As Document)
            Me._doc = doc
        End Sub

        ' ==========================================================
        ' SMART GROUPING BY ZONE (Level/System)
        ' ==========================================================
        Public Function AutoGroupClashes(ungroupedResults As List(Of ClashResult)) As List(Of ClashGroup)
            ' Keyed by exact zone text, so results with the same level and system/category share
            ' one ClashGroup.
            Dim groups As New Dictionary(Of String, ClashGroup)

            For Each res In ungroupedResults
                ' Only element A decides the zone; a result whose A element can't be found is
                ' skipped and keeps its old GroupName.
                Dim el = _doc.GetElement(res.ElementA_Id)
                If el Is Nothing Then Continue For

                ' 1. Get Level Name
                Dim levelName As String = "Unknown Level"
                If el.LevelId <> ElementId.InvalidElementId Then
                    Dim lvl = TryCast(_doc.GetElement(el.LevelId), Level)
                    If lvl IsNot Nothing Then levelName = lvl.Name
                End If
                
                ' 2. Get System Name (if applicable)
                Dim systemName As String = "General"
                ' Pipes and ducts group by their system name, or General when unassigned; any
                ' other element groups by category name, so a wall on L1 gives the key L1 - Walls.
                Dim mepCurve = TryCast(el, MEPCurve)
                If mepCurve IsNot Nothing Then
                    If mepCurve.MEPSystem IsNot Nothing Then
                        systemName = mepCurve.MEPSystem.Name
                    End If
                Else
                     systemName = el.Category.Name
                End If
                
                ' 3. Construct Zone Key
                ' Smart Grouping: Group by Level and System/Category to keep it manageable
                Dim zoneKey As String = String.Format("{0} - {1}", levelName, systemName)
                
                If Not groups.ContainsKey(zoneKey) Then
                   ' Each group is created once, named with its key, and later results append to
                   ' its Clashes list.
                   groups.Add(zoneKey, New ClashGroup() With {.Name = zoneKey})
                End If
                res.GroupName = zoneKey
                groups(zoneKey).Clashes.Add(res)
            Next
            Return groups.Values.ToList()
        End Function

        ' ==========================================================
        ' AUTO-FIX SUGGESTIONS (Refined)
        ' ==========================================================
        Public Sub AnalyzeFixes(res As ClashResult)
            ' Both elements must exist in _doc and have a model bounding box; otherwise the result
            ' keeps its previous suggestion.
            Dim elA = _doc.GetElement(res.ElementA_Id)
            Dim elB = _doc.GetElement(res.ElementB_Id)
            If elA Is Nothing OrElse elB Is Nothing Then Return

            Dim bbA = elA.BoundingBox(Nothing)
            Dim bbB = elB.BoundingBox(Nothing)
            If bbA Is Nothing OrElse bbB Is Nothing Then Return

            ' Simple Vertical Offset Logic
            Dim moveUp = bbB.Max.Z - bbA.Min.Z
            ' moveUp lifts A until its bottom meets B's top, and moveDown lowers A until its top
            ' meets B's bottom. The smaller magnitude wins, and a tie goes down. Example: A spans
            ' Z 10 to 11 and B spans 10.5 to 12, so moveUp is 2 and moveDown is -0.5, giving Move
            ' DOWN 152.4mm and a vector of -0.6.
            Dim moveDown = bbB.Min.Z - bbA.Max.Z
            Dim moveVector = XYZ.Zero
            Dim fixStr = ""

            If Math.Abs(moveUp) < Math.Abs(moveDown) Then
                ' 304.8 converts Revit's internal feet to millimetres for the text only; the
                ' vector stays in feet and goes 0.1 past the reported distance.
                fixStr = $"Move UP {moveUp * 304.8:F1}mm"
                moveVector = New XYZ(0, 0, moveUp + 0.1)
            Else
                fixStr = $"Move DOWN {Math.Abs(moveDown) * 304.8:F1}mm"
                moveVector = New XYZ(0, 0, moveDown - 0.1)
            End If

            res.SuggestedFix = fixStr
            res.SuggestedFixVector = moveVector
        End Sub

        ''' <summary>
        ''' Counts the results each element appears in, on either side: pairs (1,2) and (1,3) give
        ''' element 1 a count of 2 and elements 2 and 3 a count of 1 each.
        ''' </summary>
        Public Function GetHeatmapData(results As List(Of ClashResult)) As Dictionary(Of ElementId, Integer)
            Dim heatmap As New Dictionary(Of ElementId, Integer)
            For Each res In results
                If Not heatmap.ContainsKey(res.ElementA_Id) Then heatmap.Add(res.ElementA_Id, 0)
                If Not heatmap.ContainsKey(res.ElementB_Id) Then heatmap.Add(res.ElementB_Id, 0)
                heatmap(res.ElementA_Id) += 1
                heatmap(res.ElementB_Id) += 1
            Next
            Return heatmap
        End Function

        Public Function RunSmartInterdisciplinaryScan(doc As Document) As List(Of ClashResult)
            ' Rebinding _doc here makes later grouping and fix analysis read the scanned document.
            Me._doc = doc
            Dim engine As New ClashEngine(Me._doc)
            Dim test As New ClashTest("Standard Interdisciplinary")
            ' Ducts and pipes on one side are tested against walls, floors, structural framing and
            ' columns on the other.
            test.SelectionA.CategoryIds.Add(New ElementId(BuiltInCategory.OST_DuctCurves))
            test.SelectionA.CategoryIds.Add(New ElementId(BuiltInCategory.OST_PipeCurves))

            test.SelectionB.CategoryIds.Add(New ElementId(BuiltInCategory.OST_Walls))
            test.SelectionB.CategoryIds.Add(New ElementId(BuiltInCategory.OST_Floors))
            test.SelectionB.CategoryIds.Add(New ElementId(BuiltInCategory.OST_StructuralFraming))
            test.SelectionB.CategoryIds.Add(New ElementId(BuiltInCategory.OST_StructuralColumns))

            test.IgnoreSameFile = False
            Return engine.RunTest(test)
        End Function

        Public Function RunSelfAuditScan(doc As Document) As List(Of ClashResult)
            Me._doc = doc
            Dim engine As New ClashEngine(Me._doc)
            Dim test As New ClashTest("Self Audit")
            Dim cats = {BuiltInCategory.OST_Walls, BuiltInCategory.OST_DuctCurves, BuiltInCategory.OST_PipeCurves, BuiltInCategory.OST_StructuralFraming}
            For Each cat In cats
                test.SelectionA.CategoryIds.Add(New ElementId(cat))
            Next
            ' Assigns the same selection object, so both sides share one category list.
            test.SelectionB = test.SelectionA
            test.IgnoreSameFile = True
            Return engine.RunTest(test)
        End Function

        Public Function RunDeepFullScan(doc As Document) As List(Of ClashResult)
            Me._doc = doc
            Dim engine As New ClashEngine(Me._doc)
            Dim test As New ClashTest("Full Deep Scan")
            Dim allModelCats = {BuiltInCategory.OST_Walls, BuiltInCategory.OST_Floors, BuiltInCategory.OST_Roofs, BuiltInCategory.OST_DuctCurves, BuiltInCategory.OST_PipeCurves, BuiltInCategory.OST_Conduit, BuiltInCategory.OST_StructuralFraming, BuiltInCategory.OST_StructuralColumns, BuiltInCategory.OST_StructuralFoundation}
            ' The same nine categories go into two separate lists, so each category is tested
            ' against all of them, itself included.
            For Each cat In allModelCats
                test.SelectionA.CategoryIds.Add(New ElementId(cat))
                test.SelectionB.CategoryIds.Add(New ElementId(cat))
            Next
            test.IgnoreSameFile = False
            Return engine.RunTest(test)
        End Function

    End Class

End Namespace
