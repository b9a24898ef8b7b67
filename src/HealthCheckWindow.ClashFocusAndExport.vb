' Lets the user inspect and export clash results in this window. Selecting a result describes both
' elements and builds a category-based suggestion. It then moves to a 3D view, isolates the pair
' through an external event and shows a PNG preview exported from that view. Button handlers zoom
' to, select or temporarily isolate either element, and export results as text, CSV or an HTML
' report; the report walks every listed clash, highlights it and saves an image beside the report.
' _selectedClash is set on selection and read by the focus buttons, and waits for Revit to redraw
' combine DoEvents with Thread.Sleep.
Imports System.IO
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Text
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Threading
Imports System.Windows.Threading

Partial Public Class HealthCheckWindow


    ''' <summary>
    ''' Runs whenever the list selection changes, including when code sets SelectedIndex, so every
    ''' step below also runs during the HTML report walk.
    ''' </summary>
    Private Sub ListResults_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Clearing or resetting the list raises the event with no item, so there is nothing to
        ' show.
        If ListResults.SelectedItem Is Nothing Then Return

        ' The cast assumes every list item is a ClashDetective.ClashResult; any other item type
        ' throws InvalidCastException here.
        Dim clash = DirectCast(ListResults.SelectedItem, ClashDetective.ClashResult)
        ' The clash is stored before the element lookups, so the focus buttons still point at it
        ' even if the lookup below fails.
        _selectedClash = clash

        Dim elemA As Element = _doc.GetElement(clash.ElementA_Id)
        Dim elemB As Element = _doc.GetElement(clash.ElementB_Id)

        ' GetElement gives Nothing for an id no longer in the document, for example an element
        ' deleted after the scan, so no description or preview is attempted.
        If elemA Is Nothing OrElse elemB Is Nothing Then
            TxtClashDescription.Text = "Unable to load clash elements."
            Return
        End If

        ' Some elements have no category, so "Unknown" keeps the text and the diagnosis substring
        ' tests from failing on Nothing.
        Dim catA As String = If(elemA.Category IsNot Nothing, elemA.Category.Name, "Unknown")
        Dim catB As String = If(elemB.Category IsNot Nothing, elemB.Category.Name, "Unknown")

        ' Distance is shown as stored, with two decimals and "mm" appended; no unit conversion
        ' happens here, so 12.345 becomes "12.35mm", using the current culture's decimal
        ' separator.
        Dim descText As String = $"Element A: {elemA.Name} (ID: {elemA.Id.IntegerValue}, Category: {catA}){Environment.NewLine}" &
                                 $"Element B: {elemB.Name} (ID: {elemB.Id.IntegerValue}, Category: {catB}){Environment.NewLine}" &
                                 $"Overlap Distance: {clash.Distance:F2}mm"
        TxtClashDescription.Text = descText

        ' Generate smart diagnosis
        Dim suggestion As String = GenerateSmartDiagnosis(elemA, elemB, catA, catB, clash.Distance)
        TxtSmartSuggestion.Text = suggestion

        ' 1. Ensure we are in a 3D view for isolation (Isolate usually needs a 3D view)
        Dim uiDoc = New UIDocument(_doc)
        Dim activeView = uiDoc.ActiveView
        ' Isolation and image export run against the active view, so a non-3D view is swapped for
        ' the one Get3DView finds; if none exists, the code carries on in the current view.
        If activeView.ViewType <> ViewType.ThreeD Then
            Dim v3d = Get3DView()
            If v3d IsNot Nothing Then
                uiDoc.ActiveView = v3d
                activeView = v3d
                ' Pumping the dispatcher and pausing gives Revit time to finish activating the
                ' view before the selection is set.
                DoEvents()
                Thread.Sleep(200)
            End If
        End If

        ' 2. Set the selection first
        Dim ids = New List(Of ElementId) From {clash.ElementA_Id, clash.ElementB_Id}
        ' The selection is set before isolation so the pair stays highlighted in the isolated
        ' view.
        uiDoc.Selection.SetElementIds(ids)

        ' 3. Trigger Isolation via ExternalEvent (This avoids the API crash)
        _isolationHandler.ElementIds = ids
        ' The flag is cleared before Raise so the wait loop below waits for this request and does
        ' not see a True left over from an earlier clash.
        _isolationHandler.IsolationCompleted = False
        _isolationEvent.Raise()

        ' Wait for isolation to complete (usually very fast)
        Dim maxWaitTime As Integer = 50 ' 5 seconds max
        ' Each pass sleeps 100 ms, so 50 passes allow about 5 seconds; if the handler never sets
        ' the flag, the loop simply ends and the code continues without an error.
        Dim currentWait As Integer = 0
        ' DoEvents inside the loop keeps the dispatcher pumping, so the handler can signal
        ' completion while this method is still running.
        While Not _isolationHandler.IsolationCompleted AndAlso currentWait < maxWaitTime
            Thread.Sleep(100)
            DoEvents()
            currentWait += 1
        End While

        ' Give Revit time to update
        Thread.Sleep(500)

        ' Refresh the view to show the changes
        uiDoc.RefreshActiveView()
        ' A last pump after the refresh lets the redraw finish before the view is exported for the
        ' preview.
        DoEvents()

        ' 4. Update PREVIEW on main thread to avoid STA errors
        Me.Dispatcher.Invoke(New Action(Sub()
                                            ' Dispatcher.Invoke from the UI thread runs the
                                            ' capture synchronously, so the preview is in place
                                            ' before the notification appears.
                                            CapturePreviewFromCurrentView()
                                        End Sub))

        ShowNotification("Clash Focused", "Context Applied (BX + HI).", "info")
    End Sub

    ''' <summary>
    ''' Branches are tested in order and the first match wins, using case-sensitive substring tests
    ''' on category names. "Walls" with "Walls" always takes the first branch. "Walls" with
    ''' "Structural Columns" fails the first test and takes the second. "Pipes" with "Doors" takes
    ''' the third. Distances use F0, so 12.6 shows as "13". The two elements supply only their
    ''' names.
    ''' </summary>
    Private Function GenerateSmartDiagnosis(elemA As Element, elemB As Element, catA As String, catB As String, distance As Double) As String
        ' Generate intelligent suggestions based on clash type
        Dim suggestion As New StringBuilder()

        If catA.Contains("Wall") AndAlso catB.Contains("Wall") Then
            suggestion.AppendLine("🔍 WALL-TO-WALL CLASH DETECTED")
            suggestion.AppendLine($"Two walls are overlapping by {distance:F0}mm. This typically indicates:")
            suggestion.AppendLine("• Incorrect wall placement or alignment")
            suggestion.AppendLine("• Walls from different disciplines not coordinated")
            suggestion.AppendLine("")
            suggestion.AppendLine("💡 RECOMMENDED FIX:")
            suggestion.AppendLine($"Move '{elemA.Name}' or '{elemB.Name}' to eliminate overlap. Consider using wall joins or adjusting wall endpoints.")
        ElseIf (catA.Contains("Structural") OrElse catB.Contains("Structural")) AndAlso (catA.Contains("Wall") OrElse catB.Contains("Wall")) Then
            suggestion.AppendLine("🔍 STRUCTURAL-ARCHITECTURAL CLASH")
            suggestion.AppendLine($"Structural element clashing with architectural wall by {distance:F0}mm.")
            suggestion.AppendLine("")
            suggestion.AppendLine("💡 RECOMMENDED FIX:")
            suggestion.AppendLine("Coordinate with structural team. Options:")
            suggestion.AppendLine("• Adjust wall thickness or location")
            suggestion.AppendLine("• Create wall recess for structural element")
            suggestion.AppendLine("• Verify structural element placement")
        ElseIf catA.Contains("Pipe") OrElse catB.Contains("Pipe") OrElse catA.Contains("Duct") OrElse catB.Contains("Duct") Then
            suggestion.AppendLine("🔍 MEP COORDINATION ISSUE")
            suggestion.AppendLine($"MEP element clashing by {distance:F0}mm.")
            suggestion.AppendLine("")
            suggestion.AppendLine("💡 RECOMMENDED FIX:")
            suggestion.AppendLine("• Reroute pipe/duct to avoid obstruction")
            suggestion.AppendLine("• Adjust elevation or horizontal offset")
            suggestion.AppendLine("• Consider using fittings to navigate around clash")
        Else
            suggestion.AppendLine("🔍 ELEMENT CLASH DETECTED")
            suggestion.AppendLine($"{catA} overlapping with {catB} by {distance:F0}mm.")
            suggestion.AppendLine("")
            suggestion.AppendLine("💡 RECOMMENDED FIX:")
            suggestion.AppendLine($"Review placement of '{elemA.Name}' and '{elemB.Name}'.")
            suggestion.AppendLine("• Adjust element positions to eliminate overlap")
            suggestion.AppendLine("• Verify design intent and coordination requirements")
            suggestion.AppendLine("• Consider if overlap is intentional (e.g., hosted elements)")
        End If

        Return suggestion.ToString()
    End Function

    ''' <summary>
    ''' Exports the active view as a 1024-pixel PNG at the given path; the HTML report loop calls it
    ''' once per clash.
    ''' </summary>
    Private Sub CaptureCurrentViewToFile(outputPath As String)
        Try
            ' ExportImage adds .png automatically unless we handle it.
            ' We remove any extension to let Revit clean it up.
            Dim tempBase = outputPath.Replace(".png", "").Replace(".jpg", "")
            Dim options As New ImageExportOptions()
            options.FilePath = tempBase
            options.ImageResolution = ImageResolution.DPI_150
            options.ExportRange = ExportRange.CurrentView
            ' PixelSize with FitToPage fits the whole view into a 1024-pixel image, whatever the
            ' window size.
            options.PixelSize = 1024
            options.ZoomType = ZoomFitType.FitToPage
            options.HLRandWFViewsFileType = ImageFileType.PNG
            options.ShadowViewsFileType = ImageFileType.PNG

            _doc.ExportImage(options)
        Catch ex As Exception
            ' Errors are only written to debug output; the caller gets no signal, so a report
            ' clash can end up with no image file.
            Debug.WriteLine("Capture error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the active view to a temporary PNG, loads it into the preview image and deletes the
    ''' file.
    ''' </summary>
    Private Sub CapturePreviewFromCurrentView()
        Try
            ' Use a unique filename to prevent file lock issues
            Dim tempFile = Path.Combine(Path.GetTempPath(), "albevex_preview_" & Guid.NewGuid().ToString() & ".png")
            ' The base path without extension is passed to the export, which adds ".png", so the
            ' file to read is tempFile itself.
            Dim tempBase = tempFile.Replace(".png", "")

            Dim options As New Autodesk.Revit.DB.ImageExportOptions()
            options.FilePath = tempBase
            options.ImageResolution = ImageResolution.DPI_150
            options.ExportRange = ExportRange.CurrentView
            options.PixelSize = 1024
            options.ZoomType = ZoomFitType.FitToPage
            options.HLRandWFViewsFileType = ImageFileType.PNG
            options.ShadowViewsFileType = ImageFileType.PNG

            _doc.ExportImage(options)

            ' Revit appends .png
            Dim finalPath = tempFile
            If Not finalPath.EndsWith(".png") Then finalPath &= ".png"

            If File.Exists(finalPath) Then
                Using stream As New FileStream(finalPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Dim bi As New BitmapImage()
                    bi.BeginInit()
                    ' OnLoad reads the whole stream during EndInit, so the image no longer needs
                    ' the file once the Using block closes it, and the delete below can succeed.
                    bi.CacheOption = BitmapCacheOption.OnLoad
                    bi.StreamSource = stream
                    bi.EndInit()
                    ' Freezing makes the bitmap read-only and usable from any thread.
                    bi.Freeze()
                    ImgClashPreview.Source = bi
                End Using
                ' The image is fully loaded, so the temporary file can go.
                File.Delete(finalPath)
            End If
        Catch ex As Exception
            ' A failure replaces the diagnosis text with the error message, and the previous
            ' preview image stays in place.
            TxtSmartSuggestion.Text = "Preview Error: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Isolates and shows the given elements inside a transaction, exports the view, then rolls
    ''' back, so the isolation and any document changes are undone after the image is written.
    ''' </summary>
    Private Sub CaptureClashExport(ids As List(Of ElementId), outputPath As String)
        Try
            Dim uiDoc = New UIDocument(_doc)
            Dim activeView = uiDoc.ActiveView
            ' Temporary isolation is applied only in a 3D view; in other views the elements are
            ' just shown before capture.
            Dim isIsol As Boolean = (activeView.ViewType = ViewType.ThreeD)

            Using t As New Transaction(_doc, "Export Clash Image")
                t.Start()
                If isIsol Then activeView.IsolateElementsTemporary(ids)
                uiDoc.ShowElements(ids)
                _doc.Regenerate()
                uiDoc.RefreshActiveView()
                DoEvents()
                Thread.Sleep(150)

                Dim options As New ImageExportOptions()
                options.FilePath = outputPath.Replace(".png", "").Replace(".jpg", "")
                options.ImageResolution = ImageResolution.DPI_150
                options.ExportRange = ExportRange.CurrentView
                options.PixelSize = 1024
                options.ZoomType = ZoomFitType.FitToPage
                options.HLRandWFViewsFileType = ImageFileType.PNG
                options.ShadowViewsFileType = ImageFileType.PNG
                _doc.ExportImage(options)

                ' RollBack reverts everything done since Start, returning the view to its state
                ' before the capture.
                t.RollBack()
                DoEvents()
                Thread.Sleep(50)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Pushes a nested dispatcher frame and queues a Background-priority callback that ends it.
    ''' PushFrame therefore returns only after queued work of higher priority, such as input and
    ''' rendering, has run. This lets the window redraw during the long synchronous loops in this
    ''' class.
    ''' </summary>
    Private Sub DoEvents()
        Dim frame = New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(
            DispatcherPriority.Background,
            New DispatcherOperationCallback(Function(f)
                                                DirectCast(f, DispatcherFrame).Continue = False
                                                Return Nothing
                                            End Function),
            frame)
        Dispatcher.PushFrame(frame)
    End Sub

    ''' <summary>
    ''' Zooms to one element and makes it the only selection.
    ''' </summary>
    Private Sub ShowElement(id As ElementId)
        Dim uiDoc = New UIDocument(_doc)
        ' Using ShowElements zooms to the first element
        uiDoc.ShowElements(id)
        ' Selecting the ID ensures the object is highlighted
        uiDoc.Selection.SetElementIds(New List(Of ElementId) From {id})
    End Sub

    Private Sub BtnExportSummary_Click(sender As Object, e As RoutedEventArgs)
        ' Writes only the audit score, always under the same file name, so each export replaces
        ' the last one.
        ExportToTxt("Albevex_BIM_Score.txt", "Score: " & CStr(_auditReport.Score))
    End Sub

    Private Sub BtnExportDetail_Click(sender As Object, e As RoutedEventArgs)
        ShowNotification("Export", "CSV Export logic is being prepared.", "info")
    End Sub

    Private Sub BtnLogout_Click(sender As Object, e As RoutedEventArgs)
        ' Logging out happens before the window closes, so the session ends even though nothing
        ' else follows.
        AuthManager.Logout()
        Me.Close()
    End Sub

    Private Sub BtnExportClash_Click(sender As Object, e As RoutedEventArgs)
        TaskDialog.Show("Export", "Clash Report logic placeholder")
    End Sub

    Private Sub ExportToTxt(filename As String, content As String)
        ' SpecialFolder.Personal resolves to the user's Documents folder, which matches the
        ' notification text.
        Dim filePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), filename)
        ' WriteAllText creates the file or overwrites an existing one.
        File.WriteAllText(filePath, content)
        ShowNotification("File Saved", "Exported to Documents folder.", "success")
    End Sub

    ' --- CLASH FOCUS BUTTON HANDLERS ---
    Private Sub BtnShowElementA_Click(sender As Object, e As RoutedEventArgs)
        ' Zoom to Element A and select it
        If _selectedClash Is Nothing Then
            ' The focus buttons work only on the clash stored by the selection handler.
            ShowNotification("No Selection", "Please select a clash first.", "warning")
            Return
        End If

        Try
            Dim uiDoc = New UIDocument(_doc)
            ' The element is selected first, then ShowElements zooms the active view to it.
            uiDoc.Selection.SetElementIds(New List(Of ElementId) From {_selectedClash.ElementA_Id})
            uiDoc.ShowElements(New List(Of ElementId) From {_selectedClash.ElementA_Id})

            ' If the element has been deleted, elemA is Nothing and reading Name throws, so the
            ' Catch reports it as an error notification.
            Dim elemA As Element = _doc.GetElement(_selectedClash.ElementA_Id)
            ShowNotification("Element A", $"Zoomed to {elemA.Name}", "info")
        Catch ex As Exception
            ShowNotification("Error", "Could Not show Element A " & ex.Message, "error")
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the Element A handler, applied to the second element of the stored clash.
    ''' </summary>
    Private Sub BtnShowElementB_Click(sender As Object, e As RoutedEventArgs)
        ' Zoom to Element B and select it
        If _selectedClash Is Nothing Then
            ShowNotification("No Selection", "Please select a clash first.", "warning")
            Return
        End If

        Try
            Dim uiDoc = New UIDocument(_doc)
            uiDoc.Selection.SetElementIds(New List(Of ElementId) From {_selectedClash.ElementB_Id})
            uiDoc.ShowElements(New List(Of ElementId) From {_selectedClash.ElementB_Id})

            Dim elemB As Element = _doc.GetElement(_selectedClash.ElementB_Id)
            ShowNotification("Element B", $"Zoomed to {elemB.Name}", "info")
        Catch ex As Exception
            ShowNotification("Error", "Could Not show Element B " & ex.Message, "error")
        End Try
    End Sub

    ''' <summary>
    ''' Isolates the stored pair directly in whatever view is active, with no view switch,
    ''' transaction or external event; errors go to a notification.
    ''' </summary>
    Private Sub BtnIsolateClash_Click(sender As Object, e As RoutedEventArgs)
        ' Isolate both elements (temporary)
        If _selectedClash Is Nothing Then
            ShowNotification("No Selection", "Please select a clash first.", "warning")
            Return
        End If

        Try
            Dim uiDoc = New UIDocument(_doc)
            Dim activeView = uiDoc.ActiveView
            Dim ids As New List(Of ElementId) From {_selectedClash.ElementA_Id, _selectedClash.ElementB_Id}
            activeView.IsolateElementsTemporary(ids)
            uiDoc.ShowElements(ids)

            ' The isolation stays until the user resets it in Revit; this handler never undoes it.
            ShowNotification("Clash Isolated", "Only the clashing elements are now visible. Use 'Reset Temporary Hide/Isolate' to restore view.", "success")
        Catch ex As Exception
            ShowNotification("Error", "Could not isolate clash: " & ex.Message, "error")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the HTML report: for each listed clash it focuses, highlights and captures the view
    ''' to clash_N.png, resets the overrides, then passes the list to the exporter.
    ''' </summary>
    Private Sub BtnExportReport_Click(sender As Object, e As RoutedEventArgs)
        ' HTML export with captured Revit views for each clash
        Try
            ' An empty list returns before any dialog opens or the view changes.
            If ListResults.Items.Count = 0 Then
                ShowNotification("No Data", "No clashes to export. Run a scan first.", "warning")
                Return
            End If

            ' Show save dialog
            Dim saveDialog As New System.Windows.Forms.SaveFileDialog()
            saveDialog.Filter = "HTML Report (*.html)|*.html"
            ' The default name carries a timestamp to the second, so repeated exports suggest
            ' different names.
            saveDialog.FileName = $"ClashReport_{DateTime.Now:yyyyMMdd_HHmmss}.html"
            saveDialog.Title = "Export Clash Report"

            If saveDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim reportPath = saveDialog.FileName
                ' Images go into the report's folder as clash_1.png, clash_2.png and so on, so a
                ' later export to the same folder overwrites earlier images.
                Dim reportDir = Path.GetDirectoryName(reportPath)

                ' Get all clash results
                Dim clashResults As New List(Of ClashDetective.ClashResult)
                ' The results are copied out first because the loop changes the list's selection
                ' while it runs.
                For Each item In ListResults.Items
                    clashResults.Add(DirectCast(item, ClashDetective.ClashResult))
                Next

                ' --- STABILIZE FOR CAPTURING ---
                Dim uiDoc = New UIDocument(_doc)
                Dim activeView = uiDoc.ActiveView
                ' Switching once before the loop saves doing it per clash; with no 3D view,
                ' capture falls back to the current view, though the per-clash check below then
                ' skips each clash.
                If activeView.ViewType <> ViewType.ThreeD Then
                    Dim v3d = Get3DView()
                    If v3d IsNot Nothing Then
                        ShowNotification("Switching View", "Switching to 3D View for visual evidence...", "info")
                        uiDoc.ActiveView = v3d
                        DoEvents()
                        Thread.Sleep(500)
                    Else
                        ShowNotification("View Warning", "No suitable 3D view found. Capturing in current view.", "warning")
                    End If
                End If

                ShowNotification("Exporting", "Walking through clashes for visual evidence... Please wait.", "info")

                ' --- Walk through the clashes ---
                Dim originalIndex = ListResults.SelectedIndex

                For i As Integer = 0 To clashResults.Count - 1
                    ' Progress uses i + 1, so the last clash shows 100%; for clash 3 of 8,
                    ' (3/8)*100 = 37.5, which CInt rounds to 38.
                    Dim progress = CInt(((i + 1) / clashResults.Count) * 100)
                    TxtStatusSummary.Text = $"⏳ EXPORTING CLASH {i + 1} OF {clashResults.Count} ({progress}%)"
                    DoEvents()

                    Dim cl = clashResults(i)
                    Dim snapFileName = $"clash_{i + 1}.png"
                    ' The image path depends only on the list position, not on the clash id.
                    Dim snapPath = Path.Combine(reportDir, snapFileName)

                    ' 1. Background UI Sync
                    ListResults.SelectedIndex = i
                    ' SelectedIndex raises the list's SelectionChanged event, and scrolling keeps
                    ' the current row visible while the export runs.
                    ListResults.ScrollIntoView(ListResults.Items(i))
                    DoEvents()

                    ' 2. Focus selection and refresh before capture
                    Dim focusIds As New List(Of ElementId) From {cl.ElementA_Id, cl.ElementB_Id}

                    Dim uiDocInScope = New UIDocument(_doc)
                    Dim activeViewInScope = uiDocInScope.ActiveView

                    ' The view is checked again for each clash; if no 3D view can be found, that
                    ' clash is skipped and gets no image.
                    If activeViewInScope.ViewType <> ViewType.ThreeD Then
                        Dim v3d = Get3DView()
                        If v3d IsNot Nothing Then
                            uiDocInScope.ActiveView = v3d
                            activeViewInScope = v3d
                            DoEvents()
                        Else
                            Continue For
                        End If
                    End If

                    ' Select
                    uiDocInScope.Selection.SetElementIds(focusIds)

                    ' Isolate, show and highlight so it's part of the capture
                    activeViewInScope.IsolateElementsTemporary(focusIds)
                    ' Isolation is applied before the overrides, so only the two highlighted
                    ' elements appear in the capture.
                    uiDocInScope.ShowElements(focusIds)

                    ' Overrides change the document, so they need their own committed transaction;
                    ' the reset transaction after capture removes them.
                    Using tHighlight As New Transaction(_doc, "Highlight Clash")
                        tHighlight.Start()
                        Dim highlight As New OverrideGraphicSettings()
                        ' Red lines at weight 8 and 30% surface transparency make the pair stand
                        ' out in the exported image.
                        highlight.SetProjectionLineColor(New Color(255, 0, 0))
                        highlight.SetProjectionLineWeight(8)
                        highlight.SetSurfaceTransparency(30)
                        highlight.SetSurfaceForegroundPatternColor(New Color(255, 100, 100))

                        For Each eid In focusIds
                            activeViewInScope.SetElementOverrides(eid, highlight)
                        Next
                        tHighlight.Commit()
                    End Using

                    ' Regenerate, refresh and a 700 ms pause let the overrides reach the screen
                    ' before the view is exported.
                    _doc.Regenerate()
                    uiDocInScope.RefreshActiveView()
                    DoEvents()
                    Thread.Sleep(700)

                    ' 3. Capture PNG
                    CaptureCurrentViewToFile(snapPath)

                    ' 4. Reset after capture
                    Using tReset As New Transaction(_doc, "Reset Graphics")
                        ' Only the overrides are reset here; the temporary isolation stays until
                        ' the next clash replaces it.
                        tReset.Start()
                        For Each eid In focusIds
                            ' An empty OverrideGraphicSettings clears the element's overrides in
                            ' this view.
                            activeViewInScope.SetElementOverrides(eid, New OverrideGraphicSettings())
                        Next
                        tReset.Commit()
                    End Using
                Next

                ' Return UI to original selection
                If originalIndex >= 0 Then ListResults.SelectedIndex = originalIndex

                ' The status line shows report generation as a separate step after the captures.
                TxtStatusSummary.Text = "GENERATING HTML REPORT..."
                DoEvents()

                ' Use our polished HTML Exporter
                ShowNotification("Exporting", "Formatting PDF-ready HTML...", "info")
                ' The exporter gets the full list, the document and the chosen path, and reports
                ' success as a Boolean.
                Dim success = ClashDetective.ClashReportExporter.ExportToHtml(clashResults, _doc, reportPath)
                ' The status line returns to a clash count whatever the export result.
                TxtStatusSummary.Text = $"SCAN COMPLETE: {clashResults.Count} ISSUES"
                DoEvents()

                ' On success the report is opened with the system's default handler for .html
                ' files.
                If success Then
                    ShowNotification("Export Complete", $"Report saved to: {reportPath}", "success")

                    ' Open the report in default browser
                    Process.Start(reportPath)
                Else
                    ShowNotification("Export Failed", "Could not generate report.", "error")
                End If
            End If

        Catch ex As Exception
            ' Any exception, including one from the dialog, the view switch or a capture, ends the
            ' whole export with one error notification.
            ShowNotification("Export Error", ex.Message, "error")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first usable 3D view in order of preference. It prefers the active 3D view if it
    ''' is not a template, then the first non-template, non-assembly view with "{3D}" in its name,
    ''' then any non-template, non-assembly 3D view.
    ''' </summary>
    Private Function Get3DView() As View3D
        Try
            Dim uiDoc = New UIDocument(_doc)
            If uiDoc.ActiveView.ViewType = ViewType.ThreeD AndAlso Not uiDoc.ActiveView.IsTemplate Then Return DirectCast(uiDoc.ActiveView, View3D)

            Dim collector = New FilteredElementCollector(_doc)
            ' Name.Contains is case sensitive and matches "{3D}" anywhere in the view name.
            Dim v1 = collector.OfClass(GetType(View3D)).Cast(Of View3D)().FirstOrDefault(Function(v) Not v.IsTemplate AndAlso v.Name.Contains("{3D}") AndAlso Not v.IsAssemblyView)
            If v1 IsNot Nothing Then Return v1
            Return collector.OfClass(GetType(View3D)).Cast(Of View3D)().FirstOrDefault(Function(v) Not v.IsTemplate AndAlso Not v.IsAssemblyView)
        Catch ex As Exception
            ' Any failure gives Nothing, which callers treat the same as finding no 3D view.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Moves the clash sub-menu to the manual setup tab.
    ''' </summary>
    Private Sub BtnManualSetup_Click(sender As Object, e As RoutedEventArgs)
        TabClashSubMenu.SelectedItem = TabManualSetup
    End Sub

    Private Sub BtnExportCsv_Click(sender As Object, e As RoutedEventArgs)
        ' Enterprise Gate: Only Pro/Firm allowed
        If Not SubscriptionManager.CanExport Then
            ' Without export permission the handler stops before any file dialog appears.
            ShowUpgradePrompt("Exports are available in Pro Plans.")
            Return
        End If
        ' Simple CSV Export logic
        If ListResults.Items.Count = 0 Then
            ShowNotification("No Data", "No results to export.", "warning")
            Return
        End If

        Dim sfd As New System.Windows.Forms.SaveFileDialog()
        sfd.Filter = "CSV File (*.csv)|*.csv"
        ' The default CSV name has a timestamp to the minute, so two exports in the same minute
        ' suggest the same name.
        sfd.FileName = $"ClashReport_{DateTime.Now:yyyyMMdd_HHmm}.csv"

        If sfd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Try
                Dim sb As New StringBuilder()
                sb.AppendLine("Clash ID,Element A,Element B,Distance (mm),Location,Status")

                For Each item As Object In ListResults.Items
                    Dim res = DirectCast(item, ClashDetective.ClashResult)
                    ' Names default to "Unknown" and keep that value when an element is missing or
                    ' its lookup throws.
                    Dim eA_Name As String = "Unknown"
                    Dim eB_Name As String = "Unknown"

                    ' A lookup failure affects only this row; the export continues with the
                    ' remaining results.
                    Try
                        Dim e1 = _doc.GetElement(res.ElementA_Id)
                        If e1 IsNot Nothing Then eA_Name = e1.Name
                        Dim e2 = _doc.GetElement(res.ElementB_Id)
                        If e2 IsNot Nothing Then eB_Name = e2.Name
                    Catch ex As Exception
                    End Try

                    ' Commas in names become spaces so each row keeps six columns. Distance uses
                    ' the invariant culture, so 3.456 is written as "3.46" whatever the system
                    ' locale. Location is written as "Level 1" for every row.
                    sb.AppendLine($"{res.ResultId},{eA_Name.Replace(",", " ")},{eB_Name.Replace(",", " ")},{res.Distance.ToString("F2", Globalization.CultureInfo.InvariantCulture)},Level 1,{res.Status}")
                Next

                ' WriteAllText overwrites any existing file at the chosen path.
                File.WriteAllText(sfd.FileName, sb.ToString())
                ShowNotification("Export Success", "CSV saved successfully.", "success")
                ' The saved CSV is opened with the system's default handler for that file type.
                Process.Start(sfd.FileName)
            Catch ex As Exception
                ShowNotification("Export Error", ex.Message, "error")
            End Try
        End If
    End Sub
End Class
