' Runs the Sync button's workflow. It checks the chosen project and its secret code, runs a model
' audit and a clash scan, and turns both results into plain anonymous objects keyed by integer
' element ids. It then sends them, with the user's identity, through ApiClient.Sync. Only a
' positive result id from the server starts the second phase, which borrows the shared isolation
' handler to export an FBX, waits for it by polling, and uploads the file against that result id.
' The button is disabled for the whole run, its label names the current step, and the Finally
' block restores it on every exit.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Newtonsoft.Json.Linq

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.UI
Imports System.Windows.Threading
Imports RenraLia.ClashDetective

Partial Public Class HealthCheckWindow

    ' =========================================================================
    ' SYNC (Auto Sync Logic - Combined with Isolate Logic)
    ' =========================================================================
    Private Async Sub BtnSync_Click(sender As Object, e As RoutedEventArgs)
        ' 1. Get Selection
        Dim cmb = TryCast(FindName("CmbProjects"), System.Windows.Controls.ComboBox)
        ' The controls are looked up by name with TryCast, so each may be Nothing, and every later
        ' use of them is guarded.
        Dim txt = TryCast(FindName("TxtProjectCode"), System.Windows.Controls.TextBox)


        Dim btnSync = TryCast(FindName("BtnSync"), Button)
        Dim txtLastSync = TryCast(FindName("TxtLastSync"), TextBlock)

        Dim selectedProject As ProjectData = Nothing
        ' Anything other than a ProjectData item, or no selection at all, leaves this Nothing and
        ' stops the sync with a warning.
        If cmb IsNot Nothing Then selectedProject = TryCast(cmb.SelectedItem, ProjectData)

        If selectedProject Is Nothing Then
            ShowNotification("Selection Required", "Please select a Project from the list.", "warning")
            Return
        End If

        ' Secret Code Check
        Dim inputCode As String = ""
        If txt IsNot Nothing Then inputCode = txt.Text
        ' A missing stored code becomes empty and both sides are trimmed before comparing, so an
        ' entry of " AB12 " matches a stored "AB12". A blank entry is rejected before any
        ' comparison.
        Dim projectCode As String = If(selectedProject.SecretCode, "").Trim()
        If String.IsNullOrWhiteSpace(inputCode) OrElse inputCode.Trim() <> projectCode Then
            ShowNotification("Access Denied", "Project secret code is incorrect.", "error")
            Return
        End If
        ' The code is kept on the window only after it matches, and the same trimmed value is
        ' later passed to both the data sync and the model upload.
        _currentProjectSecretCode = projectCode

        ' The permission check comes before the button is disabled, so a refusal returns with the
        ' button untouched.
        If Not Await IsAllowed("sync") Then Return

        Try
            If btnSync IsNot Nothing Then
                btnSync.IsEnabled = False
                btnSync.Content = "INITIALIZING..."
            End If

            ' --- STEP 1: RUN FULL HEALTH CHECK (Same as Run Check button) ---
            Logger.Log("[Sync] Step 1: Health Check")
            If btnSync IsNot Nothing Then btnSync.Content = "RUNNING AUDIT..."
            DoEvents()
            ' A Nothing report is turned into an exception so the outer Catch shows the failure
            ' dialog and Finally restores the button.
            _auditReport = AuditLogic.RunFullAudit(_doc)
            If _auditReport Is Nothing Then Throw New Exception("Audit Failed: Report is Null. Check logs.")
            Logger.Log("[Sync] Health Check Complete. Score: " & _auditReport.Score)

            ' --- STEP 2: RUN SMART CLASH AUDIT ---
            Logger.Log("[Sync] Step 2: Clash Detection")
            If btnSync IsNot Nothing Then btnSync.Content = "RUNNING CLASH DETECTION..."
            DoEvents()
            _currentResults = Await RunSmartScan("full")
            ' An empty list stands in for a Nothing scan result, so the count log and the payload
            ' loop still run and the sync goes ahead with zero clashes.
            If _currentResults Is Nothing Then _currentResults = New List(Of ClashResult)
            Logger.Log("[Sync] Clash Detection Complete. Items: " & _currentResults.Count)

            ' --- STEP 3: PREPARE AND UPLOAD DATA ---
            Logger.Log("[Sync] Step 3: Preparing Payload")
            If btnSync IsNot Nothing Then btnSync.Content = "PREPARING DATA..."
            DoEvents()

            Dim model As Object = Nothing
            Dim clashesList As New List(Of Object)

            ' Build the Payload representing the Audit and Clash data.
            Try
                ' Each audit collection is projected to small records built from the element id's
                ' integer value, so the payload holds no Revit objects. Warnings carry the failing
                ' element's id, and fake dimensions carry their override value instead of a name.
                model = New With {
                        .Score = _auditReport.Score,
                        .UnusedViews = _auditReport.UnusedViews.Select(Function(v) New With {.Id = v.Id.IntegerValue, .Name = v.Name}).ToList(),
                        .NoTemplateViews = _auditReport.NoTemplateViews.Select(Function(v) New With {.Id = v.Id.IntegerValue, .Name = v.Name}).ToList(),
                        .NamingViolations = _auditReport.NamingViolations.Select(Function(v) New With {.Id = v.Id.IntegerValue, .Name = v.Name}).ToList(),
                        .ImportedCAD = _auditReport.ImportedCAD.Select(Function(i) New With {.Id = i.Id.IntegerValue, .Name = i.Name}).ToList(),
                        .InPlaceFamilies = _auditReport.InPlaceFamilies.Select(Function(f) New With {.Id = f.Id.IntegerValue, .Name = f.Name}).ToList(),
                        .Warnings = _auditReport.Warnings.Select(Function(w) New With {.FailingId = w.FailingId.IntegerValue, .Description = w.Description}).ToList(),
                        .FakeDimensions = _auditReport.FakeDimensions.Select(Function(d) New With {.Id = d.Id.IntegerValue, .ValueOverride = d.ValueOverride}).ToList(),
                        .Duplicates = _auditReport.Duplicates.Select(Function(dup) New With {.Id = dup.Id.IntegerValue, .Name = dup.Name}).ToList()
                    }

                If _currentResults IsNot Nothing Then
                    For Each res In _currentResults
                        ' Ids are resolved against the current document. A clash in which either
                        ' element no longer resolves is dropped, so this list can be shorter than
                        ' _currentResults.
                        Dim eA = _doc.GetElement(res.ElementA_Id)
                        Dim eB = _doc.GetElement(res.ElementB_Id)

                        If eA IsNot Nothing AndAlso eB IsNot Nothing Then
                            ' Elements without a category are labelled General, so a wall clashing
                            ' with an uncategorised element gives the ClashType "Walls vs
                            ' General".
                            Dim catA As String = If(eA.Category IsNot Nothing, eA.Category.Name, "General")
                            Dim catB As String = If(eB.Category IsNot Nothing, eB.Category.Name, "General")

                            clashesList.Add(New With {
                                           .IdA = eA.Id.IntegerValue.ToString(),
                                           .NameA = eA.Name,
                                           .IdB = eB.Id.IntegerValue.ToString(),
                                           .NameB = eB.Name,
                                           .ClashType = catA & " vs " & catB
                                       })
                        End If
                    Next
                End If
            Catch ex As Exception
                Logger.Log("[Sync] Payload Error: " & ex.Message)
                ' A projection error is rethrown with a prefix so it reaches the outer handler and
                ' nothing is sent.
                Throw New Exception("Failed to prepare data: " & ex.Message)
            End Try

            Dim userEmail As String = "guest@qcsuite.example"
            ' Without a signed-in user a fixed fallback email is sent, and the client below gets
            ' no token or user id.
            If AuthManager.CurrentUser IsNot Nothing Then userEmail = AuthManager.CurrentUser.Email

            Dim payload = New With {
                    .UserName = Environment.UserName,
                    .Email = userEmail,
                    .ProjectId = selectedProject.Id,
                    .Timestamp = DateTime.Now,
                    .AuditReport = model,
                    .ClashResults = clashesList
                }

            Logger.Log("[Sync] Step 4: Sending Data to Cloud")
            If btnSync IsNot Nothing Then btnSync.Content = "SYNCING DATA..."
            DoEvents()

            Dim client As New ApiClient()
            If AuthManager.CurrentUser IsNot Nothing Then
                client.AuthToken = AuthManager.CurrentUser.AuthToken
                client.UserId = AuthManager.CurrentUser.UserId
            End If

            ' Only a result id above zero counts as accepted. That id names the FBX file and ties
            ' the later model upload to this sync.
            Dim resultId As Integer = Await client.Sync(selectedProject.Id.ToString(), projectCode, payload)

            If resultId > 0 Then
                Logger.Log("[Sync] Step 4 Success. Result ID: " & resultId)
                ' The "g" format gives the current culture's short date plus short time.
                If txtLastSync IsNot Nothing Then txtLastSync.Text = DateTime.Now.ToString("g")
                Await client.LogActivity("sync", $"Project: {selectedProject.Name}, ResultID: {resultId}")

                ' --- STEP 5: EXPORT FBX MODEL ---
                Logger.Log("[Sync] Step 5: Exporting FBX")
                If btnSync IsNot Nothing Then btnSync.Content = "EXPORTING 3D MODEL..."
                DoEvents()

                ' 1. Determine Secure Path
                Dim tempRoot As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                ' The export goes under the roaming application data folder. If that folder can't
                ' be created, the system temp folder is used instead.
                Dim tempFolder As String = Path.Combine(tempRoot, "Albevex", "QC", "Model")
                Try
                    If Not Directory.Exists(tempFolder) Then Directory.CreateDirectory(tempFolder)
                Catch
                    tempFolder = Path.GetTempPath()
                End Try
                ' The file name is keyed by result ID, so result 42 writes AlbevexQC_42.fbx and
                ' each sync gets its own file.
                Dim fbxPath As String = Path.Combine(tempFolder, $"AlbevexQC_{resultId}.fbx")

                ' 2. Set Handler to EXPORT ONLY and wait
                _isolationHandler.Mode = ClashIsolationHandler.HandlerMode.ExportFBX
                _isolationHandler.ExportPath = fbxPath
                ' Both flags are cleared before raising, so values left by an earlier run can't
                ' end the wait early or pass the upload check.
                _isolationHandler.ExportSuccess = False
                _isolationHandler.IsolationCompleted = False

                ' Trigger Revit Task
                _isolationEvent.Raise()

                ' Wait for completion
                Dim timeout = DateTime.Now.AddSeconds(120)
                ' Awaiting a 500 ms delay yields the UI thread while Revit runs the external
                ' event. If the completion flag never sets, the loop gives up after 120 seconds
                ' and falls through to the success check.
                While Not _isolationHandler.IsolationCompleted AndAlso DateTime.Now < timeout
                    Await Task.Delay(500)
                End While
                ' Back to isolation, or the next clash picked in the window or side panel would export again.
                _isolationHandler.Mode = ClashIsolationHandler.HandlerMode.IsolateClash

                ' 3. Upload Model
                If _isolationHandler.ExportSuccess AndAlso File.Exists(fbxPath) Then
                    If btnSync IsNot Nothing Then btnSync.Content = "UPLOADING MODEL..."
                    DoEvents()

                    ' The project id is converted with CInt for the upload. The file is deleted
                    ' only after a successful upload, and delete errors are ignored, so a failed
                    ' upload leaves the FBX on disk.
                    Dim uploadSuccess As Boolean = Await client.UploadModel(CInt(selectedProject.Id), projectCode, resultId, fbxPath)

                    If uploadSuccess Then
                        ShowNotification("Sync Complete", "Audit, Clashes & Model synced.", "success")
                        Try
                            File.Delete(fbxPath)
                        Catch
                        End Try
                    Else
                        ShowNotification("Sync Partial", "Model Upload Failed.", "warning")
                    End If
                Else
                    ' Reached when the export reported failure, timed out, or produced no file. By
                    ' this point the audit and clash data sync has already succeeded.
                    ShowNotification("Sync Partial", "Data synced, but FBX Export failed.", "warning")
                End If

            Else
                ' Error handling
                TaskDialog.Show("Sync Rejected", "Server could not process data.")
            End If

        Catch ex As Exception
            ' The log gets the full exception text, including the stack trace, while the dialog
            ' shows only the message.
            Logger.Log("[Sync] CRITICAL ERROR: " & ex.ToString())
            TaskDialog.Show("Sync Failed", "Error: " & ex.Message)
        Finally
            ' Finally runs on every path after the button was disabled, including a server
            ' rejection and any exception, so the label and enabled state always return to normal.
            If btnSync IsNot Nothing Then
                btnSync.Content = "SYNC NOW"
                btnSync.IsEnabled = True
            End If
        End Try
    End Sub

End Class
