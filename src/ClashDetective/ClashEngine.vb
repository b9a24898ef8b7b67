Imports Autodesk.Revit.DB
Imports RenraLia.ClashDetective

Namespace ClashDetective
''' <summary>
''' Runs one clash test over two element groups in the document given at construction. Results are
''' returned per call and nothing is kept between runs.
''' </summary>
Public Class ClashEngine

    Private _doc As Document

    Public Sub New(doc As Document)
        _doc = doc
    End Sub

    ''' <summary>
    ''' Only Hard and Clearance tests produce results; any other type returns an empty list. Pairs
    ''' are ordered (A, B), so an element in both groups can be reported as both (A, B) and (B, A).
    ''' </summary>
    Public Function RunTest(test As ClashTest) As List(Of ClashResult)
        Dim results As New List(Of ClashResult)

        Dim groupA = GetElements(test.SelectionA)
        Dim groupB = GetElements(test.SelectionB)
        ' An empty group B yields nothing; the collector over its ids refuses an empty set.
        If groupB.Count = 0 Then Return results

        If test.Type = ClashType.Hard Then
            ' Iterate Clash
            For Each eA In groupA
                Dim bbA = eA.get_BoundingBox(Nothing)
                If bbA Is Nothing Then Continue For

                ' The bounding box only narrows the candidates. The solid check in
                ' CalculateOverlapDistance decides whether the pair is a clash.
                Dim outline = New Outline(bbA.Min, bbA.Max)
                Dim filter = New BoundingBoxIntersectsFilter(outline)
                
                Dim collector = New FilteredElementCollector(_doc, GetElementIds(groupB))
                collector.WherePasses(filter)
                
                For Each eB In collector
                    If eA.Id = eB.Id Then Continue For
                    If test.IgnoreSameFile AndAlso eA.Document.Equals(eB.Document) Then 
                        ' Logic for ignoring same file usually applies to central clashes but harmless here
                    End If

                    ' By default, ignore if already joined
                    If eA.Document.Equals(eB.Document) AndAlso JoinGeometryUtils.AreElementsJoined(_doc, eA, eB) Then Continue For

                    ' Joined status is only tested for elements of the same document; pairs joined
                    ' by Join Geometry never get this far.
                    Dim overlap = CalculateOverlapDistance(eA, eB)
                    ' CalculateOverlapDistance returns 0 on any failure, so geometry errors never
                    ' produce a result.
                    If overlap > 1.0 Then ' Overlap is in mm
                        ' Create Result
                        Dim r As New ClashResult With {
                            .ResultId = Guid.NewGuid().ToString(),
                            .ElementA_Id = eA.Id,
                            .ElementB_Id = eB.Id,
                            .Name = "Clash-" & (results.Count + 1),
                            .Status = ClashStatus.NewClash,
                            .Distance = overlap
                        }
                        ' Names are numbered from 1 in insertion order, taken from results.Count.
                        results.Add(r)
                    End If
                Next
            Next
        End If

        ' Run Clearance (Proximity) Test
        If test.Type = ClashType.Clearance Then
             For Each eA In groupA
                Dim bbA = eA.get_BoundingBox(Nothing)
                If bbA Is Nothing Then Continue For

                ' Expand Min and Max points for Proximity Check
                Dim tol = test.Tolerance ' In feet
                ' Each side grows by tol. For example, tol 0.5 ft turns a box spanning X 0..2 into
                ' -0.5..2.5, so any element whose box comes within tol on every axis is a
                ' candidate.
                Dim outline = New Outline(bbA.Min - New XYZ(tol, tol, tol), bbA.Max + New XYZ(tol, tol, tol))
                Dim filter = New BoundingBoxIntersectsFilter(outline)

                Dim collector = New FilteredElementCollector(_doc, GetElementIds(groupB))
                collector.WherePasses(filter)

                For Each eB In collector
                     If eA.Id = eB.Id Then Continue For
                     If test.IgnoreSameFile AndAlso eA.Document.Equals(eB.Document) Then Continue For

                     ' No real gap is measured. Every box candidate is reported, and Distance
                     ' holds the tolerance rather than the actual distance.
                     Dim r As New ClashResult With {
                        .ResultId = Guid.NewGuid().ToString(),
                        .ElementA_Id = eA.Id,
                        .ElementB_Id = eB.Id,
                        .Name = "Clearance-" & (results.Count + 1),
                        .Status = ClashStatus.NewClash,
                        .Distance = test.Tolerance
                    }
                    results.Add(r)
                Next
             Next
        End If

        Return results
    End Function

    Private Function GetElements(sel As ClashSelection) As List(Of Element)
        Dim elements As New List(Of Element)

        ' The live Revit selection takes precedence over CategoryIds. With neither set, the group
        ' is empty and the test yields nothing.
        If sel.UseCurrentSelection Then
             ' Use the elements currently selected in Revit
             Dim uidoc = New Autodesk.Revit.UI.UIDocument(_doc)
             Dim selIds = uidoc.Selection.GetElementIds()
             For Each id In selIds
                 Dim e = _doc.GetElement(id)
                 If e IsNot Nothing Then elements.Add(e)
             Next
        ElseIf sel.CategoryIds.Count > 0 Then
            ' Collects every instance of the categories in the whole document, not just one view.
            Dim collector = New FilteredElementCollector(_doc).WhereElementIsNotElementType()
            Dim multiCat = New ElementMulticategoryFilter(sel.CategoryIds)
            collector.WherePasses(multiCat)
            elements.AddRange(collector.ToElements())
        End If

        Return elements
    End Function
    
    Private Function GetElementIds(elements As List(Of Element)) As List(Of ElementId)
        Return elements.Select(Function(e) e.Id).ToList()
    End Function
    
    ' Legacy method - kept for reference but not used
    Private Function GetIntersectionVolume(e1 As Element, e2 As Element) As Double
        Return 0.0
    End Function

    Private Function CalculateOverlapDistance(elemA As Element, elemB As Element) As Double
        Try
            ' Get bounding boxes
            Dim bbA = elemA.get_BoundingBox(Nothing)
            Dim bbB = elemB.get_BoundingBox(Nothing)
            
            If bbA Is Nothing OrElse bbB Is Nothing Then Return 0.0
            
            ' Check if bounding boxes intersect (quick reject)
            Dim overlapX = Math.Max(0, Math.Min(bbA.Max.X, bbB.Max.X) - Math.Max(bbA.Min.X, bbB.Min.X))
            Dim overlapY = Math.Max(0, Math.Min(bbA.Max.Y, bbB.Max.Y) - Math.Max(bbA.Min.Y, bbB.Min.Y))
            Dim overlapZ = Math.Max(0, Math.Min(bbA.Max.Z, bbB.Max.Z) - Math.Max(bbA.Min.Z, bbB.Min.Z))
            
            If overlapX <= 0 OrElse overlapY <= 0 OrElse overlapZ <= 0 Then Return 0.0 ' No overlap
            
            ' Try to get solids from both elements for precise intersection
            Dim solidsA = GetSolidsFromElement(elemA)
            Dim solidsB = GetSolidsFromElement(elemB)
            
            If solidsA.Count = 0 OrElse solidsB.Count = 0 Then Return 0.0
            
            Dim totalVolume = 0.0
            
            ' Calculate intersection volume between solids, prioritizing larger solids
            For Each solidA In solidsA.OrderByDescending(Function(s) s.Volume).Take(3) ' Limit to first 3 largest solids
                For Each solidB In solidsB.OrderByDescending(Function(s) s.Volume).Take(3)
                    Try
                        Dim intersection = BooleanOperationsUtils.ExecuteBooleanOperation(solidA, solidB, BooleanOperationsType.Intersect)
                        If intersection IsNot Nothing AndAlso intersection.Volume > 0.000001 Then ' Minimum volume threshold
                            Dim vol = intersection.Volume
                            totalVolume = Math.Max(totalVolume, vol) ' Take the largest intersection
                            
                            ' Early exit if we found a significant intersection
                            If totalVolume > 0 Then Exit For
                        End If
                    Catch
                        ' Skip this intersection calculation if it fails
                    End Try
                Next
                ' Early exit if we found a solid intersection
                If totalVolume > 0 Then Exit For
            Next
            
            ' Convert volume to approximate linear distance (assuming small overlap)
            ' This is a rough approximation: volume^(1/3) gives a linear dimension
            If totalVolume > 0 Then
                ' The cube root turns volume into a length: 0.001 cubic feet gives 0.1 ft, times
                ' 304.8 = 30.48 mm. The 1e-6 minimum alone maps to 0.01 ft = 3.048 mm, already
                ' above the 1.0 mm threshold in RunTest.
                Dim linearDistance = totalVolume ^ (1.0 / 3.0)
                ' Convert from feet to mm for consistency with typical clash tolerance
                Return linearDistance * 304.8
            End If
            
            Return 0.0
            
        Catch
            Return 0.0
        End Try
    End Function

    Private Function GetSolidsFromElement(elem As Element) As List(Of Solid)
        Dim solids As New List(Of Solid)
        
        Try
            Dim options As New Options()
            ' Fine detail gives the fullest solids. Non-visible objects are left out so hidden
            ' geometry cannot register a clash.
            options.DetailLevel = ViewDetailLevel.Fine
            options.IncludeNonVisibleObjects = False
            options.ComputeReferences = True
            
            Dim geomElem = elem.get_Geometry(options)
            If geomElem Is Nothing Then Return solids
            
            ExtractSolidsFromGeometry(geomElem, solids, Transform.Identity)
            
        Catch ex As Exception
            ' Return empty list if geometry extraction fails
        End Try
        
        Return solids
    End Function
    
    Private Sub ExtractSolidsFromGeometry(geomElem As GeometryElement, solids As List(Of Solid), currentTransform As Transform)
        For Each geomObj As GeometryObject In geomElem
            If TypeOf geomObj Is Solid Then
                Dim solid = CType(geomObj, Solid)
                ' Drops near-empty solids, which element geometry often contains and which give no
                ' usable intersection.
                If solid.Volume > 0.0001 AndAlso solid.SurfaceArea > 0.0001 Then ' Filter out tiny solids
                    solids.Add(solid)
                End If
            ElseIf TypeOf geomObj Is GeometryInstance Then
                Dim geomInst = CType(geomObj, GeometryInstance)
                ' GetInstanceGeometry returns the family geometry placed at the instance's
                ' position, so these solids share coordinates with the other element's solids.
                Dim instGeom = geomInst.GetInstanceGeometry()
                If instGeom IsNot Nothing Then
                    Dim combinedTransform = currentTransform.Multiply(geomInst.Transform)
                    ExtractSolidsFromGeometry(instGeom, solids, combinedTransform)
                End If
            ElseIf TypeOf geomObj Is GeometryElement Then
                ExtractSolidsFromGeometry(CType(geomObj, GeometryElement), solids, currentTransform)
            End If
        Next
    End Sub
End Class
End Namespace
