' Runs as a Revit external command that requires a login, sets license flags, logs the launch and
' opens one modeless health-check window at a time. Login and the license check run on the calling
' thread before the window exists. The security check, activity log and any crash report run as
' unawaited background tasks. The shared _instance field links separate Execute calls, and any
' exception leads to a logged error and a consent dialog.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports RenraLia.ClashDetective

''' <summary>
''' Manual mode means Revit opens no transaction around Execute, so any model change must start its
''' own.
''' </summary>
<Transaction(TransactionMode.Manual)>
Public Class Command
    Implements IExternalCommand

    ' ================================================
    ' SINGLETON GUARD — prevents duplicate windows
    ' ================================================
    Private Shared _instance As HealthCheckWindow = Nothing

    Public Function Execute(commandData As ExternalCommandData,
                             ByRef message As String,
                             elements As ElementSet) As Result _
                             Implements IExternalCommand.Execute
        Try
            Dim doc = commandData.Application.ActiveUIDocument.Document

            ' Step 1: Authentication Check
            If Not AuthManager.IsAuthenticated() Then
                Dim loginWin As New LoginWindow()
                ' A False result from the login dialog ends the command as Cancelled before any
                ' license check, logging or window.
                If loginWin.ShowDialog() <> True Then
                    Return Result.Cancelled
                End If
            End If

            ' Step 2: Security & License Verification
            Task.Run(Sub() SecurityTracker.PerformSecurityCheck())
            ' Runs synchronously, so AppState holds the Free or Pro limits before the window is
            ' built, while the security check above is not awaited.
            LicenseManager.CheckLicense(commandData.Application.Application)

            ' ================================================
            ' Log that the user opened the plugin
            ' ================================================
            Task.Run(Async Function()
                         ' Failures in this fire-and-forget task are logged as API-002 rather than
                         ' raised, and nothing is sent without a user session.
                         Try
                             Dim client As New ApiClient()
                             If AuthManager.CurrentUser IsNot Nothing Then
                                 client.AuthToken = AuthManager.CurrentUser.AuthToken
                                 client.UserId = AuthManager.CurrentUser.UserId
                                 Await client.LogActivity("plugin_opened",
                                     "User opened the main QC Suite window")
                             End If
                         Catch ex As Exception
                             Logger.LogError("API-002",
                                 "Activity log POST failed: " & ex.Message,
                                 ex.StackTrace)
                         End Try
                     End Function)

            ' Step 3: Window Lifecycle
            If _instance IsNot Nothing AndAlso _instance.IsVisible Then
                ' A visible window is brought forward instead of opening a second one, though the
                ' login, license and logging steps have already run.
                _instance.Activate()
                Return Result.Succeeded
            End If

            ' Initialize and show the window
            _instance = New HealthCheckWindow(doc)

            ' Clearing the shared field on close lets the next Execute build a fresh window; a
            ' window that is open but not visible fails the IsVisible test, so a new one is
            ' created.
            AddHandler _instance.Closed,
                Sub(sender As Object, e As EventArgs)
                    _instance = Nothing  ' Reset singleton when window closes
                End Sub
            ' Show returns at once, so Execute reports Succeeded while the window stays open.
            _instance.Show()

            Return Result.Succeeded

        Catch ex As Exception
            ' ================================================
            ' ROBUST ERROR HANDLING
            ' ================================================
            Dim errCode = "SYS-500"
            ' Anything thrown above, including from the login dialog or license check, is logged
            ' under SYS-500 before the report prompt.
            Logger.LogError(errCode, "Top-level command execution failure: " & ex.Message, ex.StackTrace)
            ShowCrashConsentDialog(errCode, ex)
            Return Result.Failed
        End Try
    End Function

    ' ================================================
    ' ROBUST ERROR HANDLING: Consent dialog for crash reports
    ' ================================================
    Private Sub ShowCrashConsentDialog(errorCode As String, ex As Exception)
        ' Runs inside Execute's catch block, so any failure here is swallowed and Execute still
        ' returns Failed.
        Try
            Dim td = New TaskDialog("Albevex QC Suite — Unexpected Error")
            td.MainIcon = TaskDialogIcon.TaskDialogIconWarning
            td.MainInstruction = $"An unexpected component failure occurred. (Error Code: {errorCode})"
            td.MainContent = "Would you like to securely transmit this error report to the Albevex maintenance team?" & Environment.NewLine &
                             Environment.NewLine &
                             $"Error: {ex.Message}"
            td.ExpandedContent = "Stack Trace:" & Environment.NewLine &
                                 ex.StackTrace & Environment.NewLine &
                                 Environment.NewLine &
                                 $"Log file: {Logger.ErrorLogPath}"

            td.CommonButtons = TaskDialogCommonButtons.Yes Or TaskDialogCommonButtons.No
            td.DefaultButton = TaskDialogResult.Yes

            Dim result = td.Show()
            If result = TaskDialogResult.Yes Then
                ' Send error report
                Task.Run(Async Function()
                             ' Upload failures are discarded silently, unlike the launch log,
                             ' which records them.
                             Try
                                 Dim client As New ApiClient()
                                 ' Set auth if available (keeps UserId linked)
                                 If AuthManager.CurrentUser IsNot Nothing AndAlso
                                    Not String.IsNullOrEmpty(AuthManager.CurrentUser.AuthToken) Then
                                     ' Credentials are attached only when a session has a
                                     ' non-empty token.
                                     client.AuthToken = AuthManager.CurrentUser.AuthToken
                                     client.UserId = AuthManager.CurrentUser.UserId
                                 End If
                                 Await client.ReportError(
                                     $"{errorCode} — {ex.Message}",
                                     "revit://command/execute",
                                     0, 0,
                                     ex.StackTrace,
                                     Logger.ErrorLogPath)
                             Catch
                             End Try
                         End Function)
            Else
                Logger.Log($"{errorCode} crash report: user declined to send.")
            End If
        Catch
            ' If the dialog itself fails, don't crash further
        End Try
    End Sub

End Class
