Imports Autodesk.Revit.DB

Public Class ClashLogic

    ''' <summary>
    ''' Hard Clash: Elements physically occupy the same space.
    ''' </summary>
    Public Shared Function GetHardClashes(doc As Document, elementToCheck As Element) As List(Of Element)
        ' Tests real geometry, not boxes, so it is slower than the soft check but has no box false
        ' positives.
        Dim filter As New ElementIntersectsElementFilter(elementToCheck)
        Dim collector As New FilteredElementCollector(doc)
        collector.WhereElementIsNotElementType()
        ' Without this exclusion, the element would always be reported as clashing with itself.
        collector.Excluding(New List(Of ElementId) From {elementToCheck.Id})
        collector.WherePasses(filter)
        Return collector.ToElements().ToList()
    End Function

    ''' <summary>
    ''' Soft Clash: Elements violate minimum clearance distance (uses Bounding Box as approximation for performance).
    ''' </summary>
    Public Shared Function GetSoftClashes(doc As Document, elementToCheck As Element, tolerance As Double) As List(Of Element)
        Dim bbox = elementToCheck.BoundingBox(Nothing)
        If bbox Is Nothing Then Return New List(Of Element)

        ' Grows the box by the tolerance on every axis in internal feet. For example, 0.1 ft
        ' widens each side by 30.48 mm. Axis-aligned boxes can report diagonal elements that are
        ' actually farther apart.
        Dim outline = New Outline(bbox.Min - New XYZ(tolerance, tolerance, tolerance), bbox.Max + New XYZ(tolerance, tolerance, tolerance))
        Dim filter As New BoundingBoxIntersectsFilter(outline)

        Dim collector As New FilteredElementCollector(doc)
        collector.WhereElementIsNotElementType()
        collector.Excluding(New List(Of ElementId) From {elementToCheck.Id})
        collector.WherePasses(filter)
        Return collector.ToElements().ToList()
    End Function

    ''' <summary>
    ''' Finds exact duplicates based on location and category.
    ''' </summary>
    Public Shared Function GetDuplicateElements(doc As Document) As List(Of Element)
        ' Only point-based elements are compared. The key holds coordinates only, so elements of
        ' different categories at one spot still match.
        Dim duplicates As New List(Of Element)
        Dim collector As New FilteredElementCollector(doc)
        collector.WhereElementIsNotElementType()

        ' Dictionary to quickly check for matches by location
        Dim locationMap As New Dictionary(Of String, Element)

        For Each elem In collector
            If TypeOf elem.Location Is LocationPoint Then
                Dim p = CType(elem.Location, LocationPoint).Point
                ' Create a fuzzy key (rounded coordinates)
                Dim key = $"{p.X:F4}_{p.Y:F4}_{p.Z:F4}"

                ' The first element at a location is kept and not reported; each later one is.
                ' Three at one spot yield two.
                If locationMap.ContainsKey(key) Then
                    duplicates.Add(elem)
                Else
                    locationMap.Add(key, elem)
                End If
            End If
        Next
        Return duplicates
    End Function

    ''' <summary>
    ''' Checks for clashes between a local element and a Linked Model.
    ''' </summary>
    Public Shared Function GetLinkedClashes(doc As Document, localElement As Element, linkInstance As RevitLinkInstance) As List(Of ElementId)
        Dim clashes As New List(Of ElementId)
        Dim linkDoc = linkInstance.GetLinkDocument()
        ' An unloaded link has no document, which gives an empty result.
        If linkDoc Is Nothing Then Return clashes

        ' 1. Get Local Element Geometry (World Coordinates)
        Dim geomOptions As New Options()
        geomOptions.ComputeReferences = True ' Needed for filters sometimes, but here we need the solid
        Dim geomElem = localElement.Geometry(geomOptions)
        If geomElem Is Nothing Then Return clashes

        ' We need a Solid (or multiple) from the geometry element
        Dim localSolid As Solid = Nothing
        ' Only the first non-empty top-level solid is used. Solids inside geometry instances are
        ' not examined, and then the result is empty.
        For Each geomObj As GeometryObject In geomElem
            If TypeOf geomObj Is Solid Then
                Dim s = CType(geomObj, Solid)
                If s.Volume > 0 Then
                    localSolid = s
                    Exit For
                End If
            End If
        Next

        If localSolid Is Nothing Then Return clashes

        ' 2. Transform Local Solid to Link's Coordinate System
        Dim linkTrans As Transform = linkInstance.GetTotalTransform()
        ' The inverse maps host coordinates into the link's space so the filter can run against
        ' the link document.
        Dim invertedTrans As Transform = linkTrans.Inverse
        Dim transformedSolid As Solid = SolidUtils.CreateTransformed(localSolid, invertedTrans)

        ' 3. Collect elements in Linked Document that intersect this Solid
        Dim filter As New ElementIntersectsSolidFilter(transformedSolid)
        Dim collector As New FilteredElementCollector(linkDoc)
        collector.WhereElementIsNotElementType()
        collector.WherePasses(filter)

        ' These ids belong to the link document, not to doc.
        Return collector.ToElementIds().ToList()
    End Function


End Class
