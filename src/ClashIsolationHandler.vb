Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

''' <summary>
''' Callers set Mode and its inputs before raising the event. IsolationCompleted and ExportSuccess
''' carry the outcome back.
''' </summary>
Public Class ClashIsolationHandler
    Implements IExternalEventHandler

    Public Property Mode As HandlerMode = HandlerMode.IsolateClash
    Public Property ElementIds As List(Of ElementId)
    Public Property TargetDocument As Document
    Public Property IsolationCompleted As Boolean = False

    ' FBX Export Properties
    Public Property ExportPath As String
    Public Property ExportSuccess As Boolean = False

    Public Enum HandlerMode
        IsolateClash
        ExportFBX
    End Enum

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        Try
            Dim uidoc = app.ActiveUIDocument
            ' Without an active UI document or a target, nothing runs and both flags keep their
            ' previous values.
            If uidoc Is Nothing OrElse TargetDocument Is Nothing Then Return

            Select Case Mode
                Case HandlerMode.IsolateClash
                    ExecuteIsolation(uidoc)
                Case HandlerMode.ExportFBX
                    ExecuteExport(uidoc)
            End Select

            ' This is set even when no 3D view was found, so it marks that the handler ran, not
            ' that it succeeded.
            IsolationCompleted = True
        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine("Handler error: " & ex.Message)
            If Mode = HandlerMode.ExportFBX Then ExportSuccess = False
        End Try
    End Sub

    Private Sub ExecuteExport(uidoc As UIDocument)
        ' Reset first so a true from an earlier run is not reported again.
        ExportSuccess = False
        Dim doc As Document = TargetDocument

        ' 1. Find or prepare a 3D view
        Dim target3D As View3D = Nothing

        ' Check if active view is already valid
        If uidoc.ActiveView.ViewType = ViewType.ThreeD AndAlso Not uidoc.ActiveView.IsTemplate Then
            target3D = CType(uidoc.ActiveView, View3D)
        Else
            ' Search for first non-template {3D} view
            Dim collector As New FilteredElementCollector(doc)
            ' This takes the first match in collector order whose name contains "{3D}".
            target3D = collector.OfClass(GetType(View3D)).Cast(Of View3D)().
                        FirstOrDefault(Function(v) Not v.IsTemplate AndAlso v.Name.Contains("{3D}") AndAlso Not v.IsAssemblyView)

            If target3D IsNot Nothing Then
                uidoc.ActiveView = target3D
            End If
        End If

        ' With no usable 3D view, the export is skipped and ExportSuccess stays false.
        If target3D Is Nothing Then Return

        ' 2. Execute Export within Transaction
        Using t As New Transaction(doc, "Temp Export FBX")
            t.Start()

            ' Ensure view is clean
            If target3D.IsTemporaryHideIsolateActive() Then
                target3D.DisableTemporaryViewMode(TemporaryViewMode.TemporaryHideIsolate)
            End If
            ' The section box is turned off so the export is not clipped. The rollback below
            ' restores it.
            target3D.IsSectionBoxActive = False
            target3D.DetailLevel = ViewDetailLevel.Fine ' Use Fine detail for the export

            ' Regenerate to ensure fresh geometry for the export
            doc.Regenerate()

            Dim options As New FBXExportOptions()
            options.StopOnError = False

            Dim viewsToExport As New ViewSet()
            viewsToExport.Insert(target3D)

            ' ExportPath is a full file path
            Dim directory As String = System.IO.Path.GetDirectoryName(ExportPath)
            Dim filename As String = System.IO.Path.GetFileNameWithoutExtension(ExportPath)

            ' Export takes the folder and base name separately, and the extension in ExportPath is
            ' dropped. For example, "C:\out\model.fbx" gives "C:\out" and "model".
            ExportSuccess = doc.Export(directory, filename, viewsToExport, options)

            ' The rollback undoes the view changes. The exported file stays on disk.
            t.RollBack() ' Rollback to keep document clean
        End Using
    End Sub

    Private Sub ExecuteIsolation(uidoc As UIDocument)
        ' Get the current view
        Dim activeView As View = uidoc.ActiveView

        ' If not in 3D view, try to switch to the first non-template {3D} view
        If activeView.ViewType <> ViewType.ThreeD Then
            Dim collector As New FilteredElementCollector(TargetDocument)
            Dim view3d = collector.OfClass(GetType(View3D)).Cast(Of View3D)().
                        FirstOrDefault(Function(v) Not v.IsTemplate AndAlso v.Name.Contains("{3D}") AndAlso Not v.IsAssemblyView)
            If view3d IsNot Nothing Then
                uidoc.ActiveView = view3d
                activeView = view3d
            Else
                ' With no 3D view, nothing is isolated, but Execute still sets IsolationCompleted.
                Return
            End If
        End If

        ' Isolate and set section box using proper transaction
        If ElementIds IsNot Nothing AndAlso ElementIds.Count > 0 Then
            Using t As New Transaction(TargetDocument, "Isolate Clash (BX + HI)")
                t.Start()

                ' 1. Clear any existing isolation to ensure new selection is visible
                If activeView.IsTemporaryHideIsolateActive() Then
                    activeView.DisableTemporaryViewMode(TemporaryViewMode.TemporaryHideIsolate)
                End If

                ' 2. Isolate the specific elements
                activeView.IsolateElementsTemporary(ElementIds)

                ' 3. Update viewer selection for visual prominence
                uidoc.Selection.SetElementIds(ElementIds)

                ' 4. Set Section Box to the bounding box of the elements
                If TypeOf activeView Is View3D Then
                    Dim v3d = CType(activeView, View3D)
                    Dim bb = New BoundingBoxXYZ()
                    Dim first = True

                    For Each id In ElementIds
                        Dim el = TargetDocument.GetElement(id)
                        ' Missing elements and elements without a model bounding box are skipped.
                        Dim elBB = el?.BoundingBox(Nothing)
                        If elBB IsNot Nothing Then
                            If first Then
                                bb = elBB
                                first = False
                            Else
                                ' Simple union of bounding boxes
                                Dim newMin As New XYZ(Math.Min(bb.Min.X, elBB.Min.X), Math.Min(bb.Min.Y, elBB.Min.Y), Math.Min(bb.Min.Z, elBB.Min.Z))
                                Dim newMax As New XYZ(Math.Max(bb.Max.X, elBB.Max.X), Math.Max(bb.Max.Y, elBB.Max.Y), Math.Max(bb.Max.Z, elBB.Max.Z))
                                bb.Min = newMin
                                bb.Max = newMax
                            End If
                        End If
                    Next

                    ' If first is still true, no element had a box, and the existing section box
                    ' is left unchanged.
                    If Not first Then
                        ' Expand BB by 3 feet for "BX" context
                        Dim buffer = 3.0
                        Dim bufferVec As New XYZ(buffer, buffer, buffer)
                        bb.Min = bb.Min - bufferVec
                        bb.Max = bb.Max + bufferVec

                        v3d.SetSectionBox(bb)
                        v3d.IsSectionBoxActive = True
                    End If
                End If

                ' Flush transaction updates to the view; Regenerate needs the open transaction
                TargetDocument.Regenerate()
                t.Commit()
            End Using

            uidoc.RefreshActiveView()
        End If

        ' Mark as completed
        IsolationCompleted = True
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return "ClashIsolationHandler"
    End Function
End Class
