' Runs a clash scan in the mode chosen by a button and shows the results in this window. The click
' handler reads the mode from the button's Tag and awaits RunSmartScan. RunSmartScan first checks
' permission, then picks a scan routine on _smartLogic and stores the full list in _currentTest.
' It binds a possibly shortened list to ListResults through _currentResults. The audit log and the
' background upload always get the full list, and any exception is logged as AUD-001 and turns
' into an empty list.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Diagnostics
Imports System.Linq
Imports Autodesk.Revit.DB
Imports RenraLia.ClashDetective

Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json


Partial Public Class HealthCheckWindow

    ' --- SMART ENGINE: PROXIMITY SCAN ---
    Private Async Sub BtnSmartScan_Click(sender As Object, e As RoutedEventArgs)
        Dim btn = DirectCast(sender, Button)
        ' The mode comes from the button's Tag, so each scan button must have a non-null Tag.
        Dim mode = btn.Tag.ToString() ' "Standard" or "MEP"

        Await RunSmartScan(mode)
    End Sub

    Private Async Function RunSmartScan(mode As String) As Task(Of List(Of ClashDetective.ClashResult))
        ' If permission is denied, this returns an empty list at once, with no notification and no
        ' change to the shown results.
        If Not Await IsAllowed("clash_scan") Then Return New List(Of ClashDetective.ClashResult)()
        ShowNotification("Scanning...", $"Running {mode.ToUpper()} analysis via Smart Engine...", "info")

        Try
            ' 1. CALL THE LOGIC ENGINE
            Dim foundClashes As List(Of ClashDetective.ClashResult) = Nothing
            ' Mode matching ignores case, and any unknown mode runs the same interdisciplinary
            ' scan as "standard".
            Select Case mode.ToLower()
                Case "standard"
                    foundClashes = _smartLogic.RunSmartInterdisciplinaryScan(_doc)
                Case "mep"
                    foundClashes = _smartLogic.RunSelfAuditScan(_doc)
                Case "full"
                    foundClashes = _smartLogic.RunDeepFullScan(_doc)
                Case Else
                    foundClashes = _smartLogic.RunSmartInterdisciplinaryScan(_doc)
            End Select

            ' =============================================================
            ' 2. UPDATE UI DASHBOARD
            '    Full list stored internally.
            '    UI shows free limit for free users.
            ' =============================================================
            _currentTest = New ClashDetective.ClashTest($"Smart Scan - {mode}")
            ' _currentTest keeps every clash even when the free plan shortens the displayed list.
            _currentTest.Results = foundClashes

            Dim displayList = foundClashes

            ' FREE LIMIT: show first N clashes for free users
            If SubscriptionManager.CurrentPlan = SubscriptionManager.PlanType.Free Then
                If foundClashes.Count > SubscriptionManager.MaxVisibleClashes Then
                    ShowNotification("Free Plan Limit",
                        $"Showing first {SubscriptionManager.MaxVisibleClashes} of {foundClashes.Count} clashes. Upgrade to unlock all.", "warning")
                    ' For example, with a limit of 10 and 25 clashes found, ten are shown and the
                    ' status reads "10 SHOWN / 25 TOTAL".
                    displayList = foundClashes.Take(SubscriptionManager.MaxVisibleClashes).ToList()
                End If
            End If

            _currentResults = displayList
            ListResults.ItemsSource = _currentResults

            If _currentResults.Count > 0 Then
                ShowNotification("Scan Complete", $"Found {foundClashes.Count} total issues.", "success")
                TxtStatusSummary.Text = $"SCAN COMPLETE: {_currentResults.Count} SHOWN / {foundClashes.Count} TOTAL"
                TabClashResults.IsSelected = True
            Else
                ShowNotification("Clean Model", "No major clashes found in this mode.", "success")
                TxtStatusSummary.Text = "SCAN COMPLETE: NO ISSUES"
            End If

            Logger.LogAudit("clash_scan", $"Mode={mode}, Total={foundClashes.Count}, Shown={displayList.Count}")

            ' Upload ALL results to Unified for global learning
            Task.Run(Function() UnifiedKnowledge.UploadLocalClashesAsync(foundClashes, $"Clash:{mode}"))

            Return foundClashes

        Catch ex As Exception
            Logger.LogError("AUD-001", $"SmartScan '{mode}' failed: " & ex.Message, ex.StackTrace)
            ShowNotification("Scan Error", "Scan failed. See errors.log (Code: AUD-001).", "error")
            ' On failure the earlier _currentResults and list binding stay as they were.
            Return New List(Of ClashDetective.ClashResult)()
        End Try
    End Function

End Class
