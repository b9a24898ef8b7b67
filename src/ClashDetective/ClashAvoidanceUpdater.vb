Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace ClashDetective
''' <summary>
''' Dynamic updater that checks added or changed elements during each edit and shows a warning for
''' the first clash it finds. It only reports and never changes the model.
''' </summary>
Public Class ClashAvoidanceUpdater
    Implements IUpdater

    Private _updaterId As UpdaterId
    Private _appId As AddInId
    
    ' Static flag to enable/disable checks without unregistering
    Public Shared IsEnabled As Boolean = False

    ''' <summary>
    ''' This GUID must stay identical to the one in Unregister, which rebuilds the id rather than
    ''' keeping this instance.
    ''' </summary>
    Public Sub New(appId As AddInId)
        _appId = appId
        ' Unique ID for the updater - must be GUID
        _updaterId = New UpdaterId(_appId, New Guid("CFB8838B-4D39-4467-93C0-AD5561081734")) 
    End Sub
    
    Public Sub Execute(data As UpdaterData) Implements IUpdater.Execute
        ' IsEnabled starts False and is shared by every instance and document, so a registered
        ' updater does nothing until it is set.
        If Not IsEnabled Then Return

        Dim doc = data.GetDocument()
        
        ' Simple logic: Get added/modified elements
        Dim ids As New List(Of ElementId)
        ' Added ids come before modified ones, so the limit of 10 favours new elements.
        ids.AddRange(data.GetAddedElementIds())
        ids.AddRange(data.GetModifiedElementIds())
        
        If ids.Count = 0 Then Return

        ' LIMIT: Only check the first 10 modified elements to prevent disaster in large batches
        Dim limit = 10
        ' count only rises for elements that pass the category filter, so skipped elements do not
        ' use up the limit.
        Dim count = 0
        
        ' Allowed Categories
        Dim allowedCatIds As New List(Of BuiltInCategory) From {
            BuiltInCategory.OST_Walls,
            BuiltInCategory.OST_StructuralColumns,
            BuiltInCategory.OST_StructuralFraming,
            BuiltInCategory.OST_DuctCurves,
            BuiltInCategory.OST_PipeCurves,
            BuiltInCategory.OST_CableTray,
            BuiltInCategory.OST_Conduit,
            BuiltInCategory.OST_MechanicalEquipment,
            BuiltInCategory.OST_PlumbingFixtures,
            BuiltInCategory.OST_LightingFixtures,
            BuiltInCategory.OST_Furniture,
            BuiltInCategory.OST_Doors,
            BuiltInCategory.OST_Windows,
            BuiltInCategory.OST_SpecialityEquipment,
            BuiltInCategory.OST_GenericModel,
            BuiltInCategory.OST_Columns
        }

        For Each id In ids
            If count >= limit Then Exit For
            
            Dim elem = doc.GetElement(id)
            ' Category ids are cast to BuiltInCategory, so only built-in categories can match.
            ' OST_Floors is in the trigger filter but not in this list, so a floor change runs
            ' Execute, yet the floor is skipped and is never a hit.
            If elem Is Nothing OrElse elem.Category Is Nothing Then Continue For

            ' FILTER: Only process if in our allowed list
            If Not allowedCatIds.Contains(CType(elem.Category.Id.IntegerValue, BuiltInCategory)) Then Continue For
            
            count += 1
            
            ' 1. BBox Check first (Super fast pre-filter)
            Dim bb As BoundingBoxXYZ = elem.get_BoundingBox(Nothing)
            ' The box is used only if Min ≤ Max on every axis. Without it the collector keeps
            ' every element of the allowed categories and relies on the geometry filter alone.
            Dim hasBBox = (bb IsNot Nothing AndAlso bb.Min.X <= bb.Max.X AndAlso bb.Min.Y <= bb.Max.Y AndAlso bb.Min.Z <= bb.Max.Z)
            
            ' 2. Detailed Geometry Check
            Dim filter As New ElementIntersectsElementFilter(elem)
            
            ' Filter for Live Clash
            Dim catFilter As New ElementMulticategoryFilter(allowedCatIds)

            ' Excluding and WherePasses narrow this collector in place, so the intersect filter
            ' added below stacks on the category and box filters.
            Dim collector As New FilteredElementCollector(doc)
            collector.WhereElementIsNotElementType()
            collector.Excluding(New List(Of ElementId) From {id})
            collector.WherePasses(catFilter)

            ' If bbox is valid, restrict collector to it to speed up geometry check
            If hasBBox Then
                ' Outline constructor takes XYZ
                Dim outline As New Outline(bb.Min, bb.Max)
                Dim bboxFilter As New BoundingBoxIntersectsFilter(outline)
                collector.WherePasses(bboxFilter)
            End If

            ' 3. Geometry Intersect (Expensive, now restricted)
            Dim hits As IList(Of Element) = New List(Of Element)()
            Dim preciseCheckFailed = False
            
            Try
                ' An exception from the geometry filter is caught here and passed to the box
                ' fallback below, so the updater keeps running.
                hits = collector.WherePasses(filter).ToElements()
            Catch ex As Exception
                preciseCheckFailed = True
            End Try

            ' FALLBACK: If Precise Check FAILED, but BBox HAS hits. An empty precise result stands.
            ' This ensures we trust the structural filters (Category/BBox) even if geometry fails.
            If preciseCheckFailed AndAlso hasBBox Then
                ' A new collector is needed because the first already carries the geometry filter.
                ' In this path every box overlap counts as a hit, even when the geometry does not
                ' touch.
                Dim fallbackCollector As New FilteredElementCollector(doc)
                fallbackCollector.WhereElementIsNotElementType()
                fallbackCollector.Excluding(New List(Of ElementId) From {id})
                fallbackCollector.WherePasses(catFilter)
                
                Dim fbOutline As New Outline(bb.Min, bb.Max)
                
                ' Check Intersection
                fallbackCollector.WherePasses(New BoundingBoxIntersectsFilter(fbOutline, False))
                
                hits = fallbackCollector.ToElements()
            End If
            
            ' REFINEMENT LAYER
            Dim realHits As New List(Of Element)()
            
            ' Get the Host ID to filter out FamilyInstance-Host intersections (e.g. Equipment in Floor, Tap in Wall)
            Dim hostId As ElementId = ElementId.InvalidElementId
            ' hostId stays InvalidElementId for unhosted elements, so no hit can match it.
            Dim famInst = TryCast(elem, FamilyInstance)
            If famInst IsNot Nothing AndAlso famInst.Host IsNot Nothing Then
               hostId = famInst.Host.Id
            End If

            For Each h In hits
                ' SKIP if the found element is the Host of the FamilyInstance
                ' "Live Clash" (HUD) usually ignores the host for hosted elements
                If h.Id = hostId Then Continue For

                ' Check Joined Status (Join Geometry)
                Dim joined = False
                Try
                    joined = JoinGeometryUtils.AreElementsJoined(doc, elem, h)
                Catch ex As Exception
                    ' Treat as not joined if the check fails
                End Try
                
                Dim isClash = False
                
                ' A joined pair is a clash only when both are walls with location curves that
                ' cross or overlap. Every other joined pair is skipped.
                If joined Then
                    ' If Joined, we generally assume it's NOT a clash (Connected).
                    ' EXCEPTION: Joined walls still need an alignment check.
                    
                    ' IF BOTH are walls
                    If elem.Category.Id.IntegerValue = BuiltInCategory.OST_Walls AndAlso h.Category.Id.IntegerValue = BuiltInCategory.OST_Walls Then
                        Dim lc1 = TryCast(elem.Location, LocationCurve)
                        Dim lc2 = TryCast(h.Location, LocationCurve)
                        
                        If lc1 IsNot Nothing AndAlso lc2 IsNot Nothing Then
                            ' Do they CROSS?
                            Dim res As New IntersectionResultArray()
                            Dim setComp As SetComparisonResult = lc1.Curve.Intersect(lc2.Curve, res) 
                            
                            ' Overlap with an intersection point means the curves cross. The other
                            ' overlap results below mean collinear or shared segments, and
                            ' Disjoint leaves the pair unflagged.
                            If setComp = SetComparisonResult.Overlap AndAlso res.Size > 0 Then
                                Dim pt = res.Item(0).XYZPoint
                                
                                ' Check if intersection is just at the ENDS (Co-linear or T-connection at end)
                                Dim d0 = pt.DistanceTo(lc1.Curve.GetEndPoint(0))
                                Dim d1 = pt.DistanceTo(lc1.Curve.GetEndPoint(1))
                                Dim d2 = pt.DistanceTo(lc2.Curve.GetEndPoint(0))
                                Dim d3 = pt.DistanceTo(lc2.Curve.GetEndPoint(1))
                                
                                ' If distance to end is very small (e.g. 0.1 ft ~ 30mm), it's a connection, NOT a clash.
                                ' If it's in the middle, it IS a clash.
                                Dim atEndA = (d0 < 0.1 OrElse d1 < 0.1)
                                Dim atEndB = (d2 < 0.1 OrElse d3 < 0.1)
                                
                                ' A point near an end of either wall passes, as at an L-corner or
                                ' a T-junction, where one wall ends midway along the other. Only
                                ' walls crossing midway along both are flagged.
                                If Not atEndA AndAlso Not atEndB Then
                                    ' Intersection is in the middle of both walls -> It is likely a Perpendicular Clash!
                                    isClash = True
                                End If
                            ElseIf setComp = SetComparisonResult.Overlap OrElse setComp = SetComparisonResult.Subset OrElse setComp = SetComparisonResult.Superset OrElse setComp = SetComparisonResult.Equal Then
                                ' Overlapping or co-linear location curves are flagged as a clash
                                isClash = True
                            End If
                        End If
                    End If
                    
                    If Not isClash Then Continue For
                Else
                    ' NOT Joined -> Default Clash
                End If
                
                ' If we reached here, it's a clash (Non-Joined OR Joined but crossing)
                realHits.Add(h)
            Next

            ' LOG EVERY CHECK (Forensic Debugging)
            ' Write to file on Desktop to see if we are even running
            Try
                ' Appends one line per checked element to a text file on the desktop. Errors are
                ' swallowed so they never stop the check.
                Dim path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "Albevex_ClashDebug.txt")

                IO.File.AppendAllText(path, $"Time: {DateTime.Now}, Elem: {elem.Name}, Id: {elem.Id.IntegerValue}, Cat: {elem.Category.Name}, Hits: {hits.Count}, ActualHits: {realHits.Count}, BBox: {hasBBox}, PreciseFail: {preciseCheckFailed}{Environment.NewLine}")
            Catch
                ' Ignore logging errors
            End Try
            
            ' Notify using HUD
            If realHits.Count > 0 Then
                ' Only the first real hit is named, and Exit For ends the loop, so later elements
                ' in the same change are not checked once a warning is shown.
                Dim hElem = realHits(0)
                Dim name As String = hElem.Name
                Dim catName As String = hElem.Category.Name
                Dim msg As String = $"LIVE COLLISION: {catName} ({name})"
                
                ' Update Static HUD
                HealthCheckWindow.ShowStaticNotification("Live Clash Warning", msg, "warning")
                Exit For ' Only notify once
            End If
        Next
    End Sub

    Public Function GetUpdaterId() As UpdaterId Implements IUpdater.GetUpdaterId
        Return _updaterId
    End Function

    Public Function GetChangePriority() As ChangePriority Implements IUpdater.GetChangePriority
        Return ChangePriority.Structure
    End Function

    Public Function GetUpdaterName() As String Implements IUpdater.GetUpdaterName
        Return "Clash Avoidance HUD"
    End Function

    Public Function GetAdditionalInformation() As String Implements IUpdater.GetAdditionalInformation
        Return "Warns users of clashes during modeling."
    End Function
    
    ' Helper to Register (Call this once)
    Public Shared Sub Register(app As UIControlledApplication)
        Dim up As New ClashAvoidanceUpdater(app.ActiveAddInId)
        ' The updater must be registered before AddTrigger, since triggers attach to its id.
        UpdaterRegistry.RegisterUpdater(up)
        
        ' Trigger on Geometry Modification or Addition for specific categories
        ' Note: UpdaterRegistry trigger doesn't support categories directly in the same way as Filters, 
        ' but we can filter via ElementMulticategoryFilter.
        Dim catFilter As New ElementMulticategoryFilter(
            New List(Of BuiltInCategory) From {
                BuiltInCategory.OST_Walls,
                BuiltInCategory.OST_Floors,
                BuiltInCategory.OST_StructuralColumns,
                BuiltInCategory.OST_StructuralFraming,
                BuiltInCategory.OST_DuctCurves,
                BuiltInCategory.OST_PipeCurves,
                BuiltInCategory.OST_CableTray,
                BuiltInCategory.OST_Conduit,
                BuiltInCategory.OST_MechanicalEquipment,
                BuiltInCategory.OST_PlumbingFixtures,
                BuiltInCategory.OST_LightingFixtures,
                BuiltInCategory.OST_Furniture,
                BuiltInCategory.OST_Doors,
                BuiltInCategory.OST_Windows,
                BuiltInCategory.OST_SpecialityEquipment,
                BuiltInCategory.OST_GenericModel,
                BuiltInCategory.OST_Columns
            }
        )
        
        ' Geometry Change Trigger
        UpdaterRegistry.AddTrigger(up.GetUpdaterId(), catFilter, Element.GetChangeTypeGeometry())
        ' Also Addition 
        UpdaterRegistry.AddTrigger(up.GetUpdaterId(), catFilter, Element.GetChangeTypeElementAddition())
        ' GetChangeTypeAny already covers geometry changes and additions, so Execute fires on any
        ' change in these categories, including parameter-only edits.
        UpdaterRegistry.AddTrigger(up.GetUpdaterId(), catFilter, Element.GetChangeTypeAny())
    End Sub
    
    Public Shared Sub Unregister(app As UIControlledApplication)
        ' Must use the same AddInId and GUID as the constructor, or a different id is
        ' unregistered.
        UpdaterRegistry.UnregisterUpdater(New UpdaterId(app.ActiveAddInId, New Guid("CFB8838B-4D39-4467-93C0-AD5561081734")))
    End Sub
End Class
End Namespace
