' Drives the health-check window's dashboard, audit detail grid and clash tools, all reading
' shared fields of the window such as _auditReport, _categoryMap, _currentTest and
' _currentResults. UpdateDashboard and PopulateDetailedFilters render an existing audit report:
' the category combo is filled from the report, and selecting an entry rebuilds the grid rows that
' BtnShow_Click hands to ShowElement. BtnRunCustomClash_Click builds and runs a clash test,
' keeping the full result list on _currentTest and a possibly plan-limited list in _currentResults
' for the results list and the side panel. Grouping, heatmap, fix-suggestion and view-creation
' handlers then work on those stored results, so a test must be run first.
Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Partial Public Class HealthCheckWindow

#Region "Logging Helper"
    ''' <summary>
    ''' Appends one timestamped line to the RtbDebugLog box, found by name at call time, and does
    ''' nothing if that control is absent; any exception raised while logging is swallowed, so
    ''' callers are never interrupted by it.
    ''' </summary>
    Private Sub LogToUi(ByVal msg As String, Optional isError As Boolean = False)
        Try
            Dim rtb = TryCast(FindName("RtbDebugLog"), RichTextBox)
            If rtb IsNot Nothing Then
                Dim p As New Documents.Paragraph()
                Dim r As New Documents.Run(Date.Now.ToString("HH:mm:ss") & " " & msg)

                If isError Then
                    r.Foreground = New Media.SolidColorBrush(Media.Colors.Red)
                    r.FontWeight = FontWeights.Bold
                Else
                    r.Foreground = New Media.SolidColorBrush(Media.Colors.Black)
                End If

                p.Inlines.Add(r)
                rtb.Document.Blocks.Add(p)
                ' Keeps the newest line visible after each append.
                rtb.ScrollToEnd()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Removes every paragraph LogToUi has added to the log box.
    ''' </summary>
    Private Sub BtnClearLogs_Click(sender As Object, e As RoutedEventArgs)
        Dim rtb = TryCast(FindName("RtbDebugLog"), RichTextBox)
        If rtb IsNot Nothing Then rtb.Document.Blocks.Clear()
    End Sub
#End Region

    ' === UPDATE DASHBOARD ===
    Private Sub UpdateDashboard()
        ' Score bands: 80 and above is green, 60 to 79 orange and anything lower red, so a score
        ' of 75 shows orange with "Needs Attention."
        TxtScore.Text = _auditReport.Score.ToString()

        If _auditReport.Score >= 80 Then
            TxtScore.Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(39, 174, 96))
            TxtRecommendation.Text = "Excellent. The model is clean."
        ElseIf _auditReport.Score >= 60 Then
            TxtScore.Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(243, 156, 18))
            TxtRecommendation.Text = "Needs Attention."
        Else
            TxtScore.Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(231, 76, 60))
            TxtRecommendation.Text = "Critical. Audit immediately."
        End If

        ' Helper to set value with color coding
        SetVal(ValCad, _auditReport.ImportedCAD.Count, 1, 5)
        ' The two thresholds per metric are warn then critical; for example 120 warnings against
        ' 50 and 200 shows orange, while 200 or more shows red.
        SetVal(ValInPlace, _auditReport.InPlaceFamilies.Count, 5, 15)
        SetVal(ValWarnings, _auditReport.Warnings.Count, 50, 200)
        ' The warning count is written to two separate text blocks so the hero tile and the grid
        ' tile stay in step.
        SetVal(ValWarningsHero, _auditReport.Warnings.Count, 50, 200)
        SetVal(ValUnused, _auditReport.UnusedViews.Count, 20, 50)
        SetVal(ValNoTemplate, _auditReport.NoTemplateViews.Count, 5, 20)
        SetVal(ValNaming, _auditReport.NamingViolations.Count, 1, 5)
        SetVal(ValDuplicates, _auditReport.Duplicates.Count, 1, 5)
        SetVal(ValFakeDims, _auditReport.FakeDimensions.Count, 1, 5)
    End Sub

    ''' <summary>
    ''' Colours a count by severity; the critical threshold is tested first, so a value at or above
    ''' crit is red even though it also passes warn, and anything below warn, including zero, is
    ''' green.
    ''' </summary>
    Private Sub SetVal(txt As TextBlock, val As Integer, warn As Integer, crit As Integer)
        txt.Text = val.ToString()
        If val >= crit Then
            txt.Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(231, 76, 60))
        ElseIf val >= warn Then
            txt.Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(243, 156, 18))
        Else
            txt.Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(39, 174, 96))
        End If
    End Sub

    ' === POPULATE FILTERS ===
    Private Sub PopulateDetailedFilters()
        ' The map is replaced before the combo is cleared, because clearing can raise
        ' SelectionChanged, and that handler then finds no selected item and returns early.
        _categoryMap = New Dictionary(Of String, String)()
        CmbCategories.Items.Clear()

        ' Each label embeds its count, and that full label text is the dictionary key that
        ' CmbCategories_SelectionChanged later looks up; labels must therefore stay distinct or
        ' Dictionary.Add throws.
        AddItem("Imported CAD (" & _auditReport.ImportedCAD.Count & ")", "imported_cad")
        AddItem("In-Place Families (" & _auditReport.InPlaceFamilies.Count & ")", "in_place")
        AddItem("Liar Dimensions (" & _auditReport.FakeDimensions.Count & ")", "fake_dims")
        AddItem("Warnings (" & _auditReport.Warnings.Count & ")", "warnings")
        AddItem("Unused Views (" & _auditReport.UnusedViews.Count & ")", "unused_views")
        AddItem("Views w/o Template (" & _auditReport.NoTemplateViews.Count & ")", "no_template")
        AddItem("Naming Violations (" & _auditReport.NamingViolations.Count & ")", "naming_violations")
        AddItem("Duplicates (" & _auditReport.Duplicates.Count & ")", "duplicates")

        ' Selecting the first entry raises SelectionChanged, so the grid opens already filled with
        ' the imported CAD rows.
        CmbCategories.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Adds the label to the combo and records which internal key it stands for.
    ''' </summary>
    Private Sub AddItem(display As String, key As String)
        _categoryMap.Add(display, key)
        CmbCategories.Items.Add(display)
    End Sub

    Private Sub CmbCategories_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        If CmbCategories.SelectedItem Is Nothing Then Return
        ' Recovers the internal key from the displayed label, since the combo holds only plain
        ' strings.
        Dim key = _categoryMap(CmbCategories.SelectedItem.ToString())
        Dim items = New List(Of AuditGridItem)()

        Select Case key
            Case "imported_cad"
                For Each i In _auditReport.ImportedCAD
                    ' Imported CAD rows carry no name of their own, so a fixed label is shown;
                    ' RefId keeps the element id that BtnShow_Click passes to ShowElement.
                    items.Add(New AuditGridItem With {.Id = i.Id.ToString(), .Name = "Imported CAD", .Context = "Model", .RefId = i.Id})
                Next
            Case "in_place"
                For Each f In _auditReport.InPlaceFamilies
                    items.Add(New AuditGridItem With {.Id = f.Id.ToString(), .Name = f.Name, .Context = "Model", .RefId = f.Id})
                Next
            Case "unused_views"
                For Each v In _auditReport.UnusedViews
                    ' View-based categories use the "Browser" context, while model elements use
                    ' "Model".
                    items.Add(New AuditGridItem With {.Id = v.Id.ToString(), .Name = v.Name, .Context = "Browser", .RefId = v.Id})
                Next
            Case "naming_violations"
                For Each v In _auditReport.NamingViolations
                    items.Add(New AuditGridItem With {.Id = v.Id.ToString(), .Name = v.Name, .Context = "Browser", .RefId = v.Id})
                Next
            Case "no_template"
                For Each v In _auditReport.NoTemplateViews
                    items.Add(New AuditGridItem With {.Id = v.Id.ToString(), .Name = v.Name, .Context = "Browser", .RefId = v.Id})
                Next
            Case "warnings"
                For Each w In _auditReport.Warnings
                    ' Warning rows point at the failing element's id and show the warning's
                    ' description as the name.
                    items.Add(New AuditGridItem With {.Id = w.FailingId.ToString(), .Name = w.Description, .Context = "Warning", .RefId = w.FailingId})
                Next
            Case "fake_dims"
                For Each d In _auditReport.FakeDimensions
                    ' Dimension rows show the override text prefixed with "Override: ".
                    items.Add(New AuditGridItem With {.Id = d.Id.ToString(), .Name = "Override: " & d.ValueOverride, .Context = "View", .RefId = d.Id})
                Next
            Case "duplicates"
                For Each dup In _auditReport.Duplicates
                    items.Add(New AuditGridItem With {.Id = dup.Id.ToString(), .Name = dup.Name, .Context = "Model", .RefId = dup.Id})
                Next
        End Select
        ' A new list is assigned each time, so the grid always shows only the chosen category.
        GridData.ItemsSource = items
    End Sub

    Private Sub GridData_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
    End Sub

    Private Sub BtnShow_Click(sender As Object, e As RoutedEventArgs)
        ' Does nothing without a grid selection or when the row has no element id.
        If GridData.SelectedItem Is Nothing Then Return
        Dim item = CType(GridData.SelectedItem, AuditGridItem)
        If item.RefId IsNot Nothing Then ShowElement(item.RefId)
    End Sub

    ' === LAUNCH RESOLUTION HUB ===
    Private Sub BtnLaunchHub_Click(sender As Object, e As RoutedEventArgs)
        ' The hub is fed from _currentResults, which only BtnRunCustomClash_Click fills in this
        ' code, so an empty or unset list stops here with a warning.
        If _currentResults Is Nothing OrElse _currentResults.Count = 0 Then
            ShowNotification("No Data", "Please run a Smart Scan first.", "warning")
            Return
        End If

        ' The side panel is reached through a shared Instance; if it has not been created there is
        ' nothing to hand the session to.
        If QCPanelPage.Instance Is Nothing Then
            ShowNotification("Error", "Side Panel not initialized.", "error")
            Return
        End If

        ' Initialize the panel with data
        QCPanelPage.Instance.InitializeSession(_doc, _currentResults, _isolationHandler, _isolationEvent)

        Try
            ShowNotification("Engineer Mode", "Resolution Hub Logic Loaded to Side Panel. Open the panel to view.", "success")
        Catch ex As Exception
        End Try
    End Sub

    ' === UI BEHAVIOR HANDLERS ===
    Private Sub CmbSource_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' Shared by both source combos; which list to toggle is chosen from the sender's Name, so
        ' the combos must keep the names CmbSourceA and CmbSourceB.
        Dim cmb As ComboBox = TryCast(sender, ComboBox)
        If cmb Is Nothing Then Return
        ' Guards against the handler running before both category lists exist.
        If ListCatA Is Nothing OrElse ListCatB Is Nothing Then Return

        ' 0 = Categories, 1 = Current Selection
        Dim isCategorySource As Boolean = (cmb.SelectedIndex = 0)

        If cmb.Name = "CmbSourceA" Then
            ListCatA.IsEnabled = isCategorySource
            ' Index 0 means categories; any other index dims and disables the category list,
            ' because the set will come from the current selection instead.
            ListCatA.Opacity = If(isCategorySource, 1.0, 0.5)
        ElseIf cmb.Name = "CmbSourceB" Then
            ListCatB.IsEnabled = isCategorySource
            ListCatB.Opacity = If(isCategorySource, 1.0, 0.5)
        End If
    End Sub

    Private Sub BtnRunCustomClash_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' 1. Get Inputs
            Dim testName As String = TxtTestName.Text
            ' An empty name falls back to a time-stamped default such as "Custom Audit 14:05".
            If String.IsNullOrWhiteSpace(testName) Then testName = "Custom Audit " & Date.Now.ToString("HH:mm")

            Dim toleranceMm As Double = 0.001
            ' A failed parse leaves toleranceMm at zero, so it is reset to the 0.001 mm default.
            If Not Double.TryParse(TxtTolerance.Text, toleranceMm) Then toleranceMm = 0.001
            ' Revit API lengths are in feet, so millimetres are divided by 304.8; for example 5 mm
            ' becomes about 0.0164 ft.
            Dim toleranceFt As Double = toleranceMm / 304.8

            ' 2. Determine Type
            Dim selectedType = ClashDetective.ClashType.Hard
            ' Index 1 selects clearance and index 2 duplicate; every other index keeps the
            ' hard-clash default.
            If CmbClashType.SelectedIndex = 1 Then selectedType = ClashDetective.ClashType.Clearance
            If CmbClashType.SelectedIndex = 2 Then selectedType = ClashDetective.ClashType.Duplicate

            ' 3. Build Test Object
            Dim test = New ClashDetective.ClashTest(testName) With {
                    .Type = selectedType,
                    .Tolerance = toleranceFt
                }

            ' 4. Set Selection A
            If CmbSourceA.SelectedIndex = 0 Then
                ' Each set is validated before the engine runs, so a missing category returns
                ' early without running anything or changing the stored test and results.
                Dim selectedACats = ListCatA.SelectedItems.Cast(Of Category)().ToList()
                If selectedACats.Count = 0 Then
                    ShowNotification("Set A", "Select at least one category.", "warning")
                    Return
                End If
                test.SelectionA.CategoryIds = selectedACats.Select(Function(c) c.Id).ToList()
            Else
                test.SelectionA.UseCurrentSelection = True
            End If

            ' 5. Set Selection B
            If CmbSourceB.SelectedIndex = 0 Then
                Dim selectedBCats = ListCatB.SelectedItems.Cast(Of Category)().ToList()
                If selectedBCats.Count = 0 Then
                    ShowNotification("Set B", "Select at least one category.", "warning")
                    Return
                End If
                test.SelectionB.CategoryIds = selectedBCats.Select(Function(c) c.Id).ToList()
            Else
                test.SelectionB.UseCurrentSelection = True
            End If

            ' 6. Run Engine
            ShowNotification("Running Custom Audit", "Processing geometry...", "info")

            ' The engine runs synchronously on the active document.
            Dim engine = New ClashDetective.ClashEngine(_doc)
            Dim allResults = engine.RunTest(test)
            _currentTest = test
            ' The complete result list is kept on _currentTest, and grouping and the heatmap read
            ' from there, not from the possibly trimmed visible list.
            _currentTest.Results = allResults

            Dim visibleResults = allResults

            ' Apply Plan Restrictions (Upgrade Prompt)
            If SubscriptionManager.CurrentPlan = SubscriptionManager.PlanType.Free Then
                ' On the free plan only the first MaxVisibleClashes results are shown; with a
                ' limit of 50 and 80 results, 50 are listed and a warning is raised.
                If allResults.Count > SubscriptionManager.MaxVisibleClashes Then
                    ShowNotification("Limit Reached", $"Showing first {SubscriptionManager.MaxVisibleClashes} clashes.", "warning")
                    visibleResults = allResults.Take(SubscriptionManager.MaxVisibleClashes).ToList()
                End If
            End If

            ' _currentResults is what the results list and the Resolution Hub use.
            _currentResults = visibleResults
            ListResults.ItemsSource = _currentResults

            If _currentResults.Count > 0 Then
                ShowNotification("Complete", $"Found {_currentResults.Count} clashes.", "success")
                TxtStatusSummary.Text = $"CUSTOM: {_currentResults.Count} ISSUES"
                ' Switches to the results tab only when there is something to review.
                TabClashResults.IsSelected = True
            Else
                ShowNotification("Clean", "No clashes found.", "success")
                TxtStatusSummary.Text = "CUSTOM: CLEAN"
            End If

        Catch ex As Exception
            ' Any failure during input reading or the engine run is reported as a notification
            ' instead of escaping the click handler.
            ShowNotification("Error", "Audit Failed: " & ex.Message, "error")
        End Try
    End Sub

    ' === COMMERCIAL FEATURE: REAL-TIME CLASH MONITORING ===
    Private Sub ChkRealTime_Click(sender As Object, e As RoutedEventArgs)
        ' The click has already toggled the box, so when the plan forbids live monitoring it is
        ' unchecked again before the prompt is shown.
        If Not SubscriptionManager.CanUseLiveMonitor Then
            ' Revert check and prompt
            ChkRealTime.IsChecked = False
            ShowUpgradePrompt("Live Monitoring is a Pro feature.")
            Return
        End If

        Try
            ' Enabling or disabling is done through the shared IsEnabled flag on the updater; the
            ' check box text and colour then mirror that state.
            Dim isEnabled As Boolean = ChkRealTime.IsChecked.Value
            ClashDetective.ClashAvoidanceUpdater.IsEnabled = isEnabled
            If isEnabled Then
                ChkRealTime.Content = "🟢 LIVE MONITORING ON"
                ChkRealTime.Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(39, 174, 96))
                ChkRealTime.BorderBrush = ChkRealTime.Foreground
                ShowNotification("Real-Time", "Live clash monitoring enabled.", "success")
            Else
                ChkRealTime.Content = "🔴 LIVE MONITORING OFF"
                ChkRealTime.Foreground = Media.Brushes.Gray
                ChkRealTime.BorderBrush = Media.Brushes.Gray
                ShowNotification("Real-Time", "Monitoring disabled.", "info")
            End If
        Catch ex As Exception
            ' Any exception while toggling is reported as the updater not being registered.
            ShowNotification("Real-Time Error", "Updater not registered.", "error")
        End Try
    End Sub

    ''' <summary>
    ''' Shows a blocking information dialog with the feature message followed by a fixed upgrade
    ''' line.
    ''' </summary>
    Private Sub ShowUpgradePrompt(msg As String)
        Dim fullMsg As String = msg & vbCrLf & "Please visit our website portal to upgrade your plan."

        System.Windows.MessageBox.Show(fullMsg, "Upgrade Required", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ' === COMMERCIAL FEATURE: SMART GROUPING & FILTERING ===
    Private Sub BtnGroup_Click(sender As Object, e As RoutedEventArgs)
        ' Needs a completed test with at least one result; grouping works on the full, untrimmed
        ' result list.
        If _currentTest Is Nothing OrElse _currentTest.Results.Count = 0 Then Return

        Dim groups = _smartLogic.AutoGroupClashes(_currentTest.Results)
        Dim msg As String = "Created " & groups.Count & " Groups:" & vbCrLf
        For Each g In groups
            msg &= "- " & g.Name & " (" & g.Count & " clashes)" & vbCrLf
        Next
        ShowNotification("Smart Grouping", "Created " & groups.Count & " logical groups for review.", "success")
    End Sub

    ' === COMMERCIAL FEATURE: HEATMAP MODE ===
    Private Sub BtnHeatmap_Click(sender As Object, e As RoutedEventArgs)
        If _currentTest Is Nothing Then Return

        ' The heatmap maps element ids to numbers; elements with a value of 2 or more are
        ' highlighted, and if none qualify nothing is changed and no notification appears.
        Dim heatmap = _smartLogic.GetHeatmapData(_currentTest.Results)

        Dim recurringElements As New List(Of ElementId)
        For Each kvp In heatmap
            If kvp.Value >= 2 Then
                recurringElements.Add(kvp.Key)
            End If
        Next

        If recurringElements.Count > 0 Then
            ' Overrides change the model, so they must run inside a transaction.
            Using t As New Transaction(_doc, "Clash Heatmap")
                t.Start()
                Dim ogs As New OverrideGraphicSettings()
                ' Both projection lines and the surface foreground pattern are set to red.
                ogs.SetProjectionLineColor(New Color(255, 0, 0)) ' Red
                ogs.SetSurfaceForegroundPatternColor(New Color(255, 0, 0))

                For Each id In recurringElements
                    Try
                        ' Each element is overridden on its own, so one failure is skipped and
                        ' does not stop the rest or roll back the transaction.
                        _doc.ActiveView.SetElementOverrides(id, ogs)
                    Catch
                    End Try
                Next
                t.Commit()
            End Using
            ShowNotification("Heatmap Mode", "Highlighted " & recurringElements.Count & " critical clash zones.", "info")
        End If
    End Sub

    ' === COMMERCIAL FEATURE: SMART FIX SUGGESTIONS ===
    Private Sub BtnSuggestFix_Click(sender As Object, e As RoutedEventArgs)

        ' Works on the clash selected in the results list, which shows _currentResults.
        If ListResults.SelectedItem Is Nothing Then Return

        Dim res = CType(ListResults.SelectedItem, ClashDetective.ClashResult)

        ' Run rule-based fix analysis
        _smartLogic.AnalyzeFixes(res)

        ' Display result
        If Not String.IsNullOrEmpty(res.SuggestedFix) Then
            TxtSmartSuggestion.Text = res.SuggestedFix
            ShowNotification("AI Diagnosis", "Suggested fix calculated.", "success")
        Else
            TxtSmartSuggestion.Text = "No clear fix found for this overlap."
            ShowNotification("Analysis Complete", "Unable to determine best fix automatically.", "warning")
        End If
    End Sub

    Private Sub BtnCreateView_Click(sender As Object, e As RoutedEventArgs)
        ' Requires a selected clash; both of its element ids are isolated in the new view.
        If ListResults.SelectedItem Is Nothing Then Return
        Dim res = CType(ListResults.SelectedItem, ClashDetective.ClashResult)

        Using t As New Transaction(_doc, "Create Clash View")
            t.Start()
            ' Uses the first 3D view family type found; if there is none, no view is created and
            ' the transaction commits with no changes.
            Dim vft = New FilteredElementCollector(_doc).OfClass(GetType(ViewFamilyType)).Cast(Of ViewFamilyType)().FirstOrDefault(Function(x) x.ViewFamily = ViewFamily.ThreeDimensional)
            If vft IsNot Nothing Then
                ' Revit view names must be unique, so the current tick count is appended to the
                ' clash name.
                Dim viewName = $"Clash_{res.Name}_{Date.Now.Ticks}"
                Dim clashView = View3D.CreateIsometric(_doc, vft.Id)
                clashView.Name = viewName
                ' Temporary isolation limits the view to the two clashing elements without
                ' changing their visibility elsewhere.
                clashView.IsolateElementsTemporary(New List(Of ElementId) From {res.ElementA_Id, res.ElementB_Id})
                ShowNotification("View Created", $"3D Clash View '{viewName}' is ready.", "success")
            End If
            t.Commit()
        End Using
    End Sub
End Class
