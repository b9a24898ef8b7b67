Imports System.IO
Imports System.Threading.Tasks
Imports Autodesk.Revit.UI

' =============================================================================
'  SecurityTracker — tamper / reverse-engineering detection
'
'  Only a short list of known .NET decompilers, IL disassemblers and analysis
'  tools is flagged.  Common user-side applications are exempted by an
'  allowlist that is checked first.
' =============================================================================
Public Class SecurityTracker
    ''' <summary>
    ''' Kept under the user's roaming application data folder, so the attempt count survives
    ''' restarts and add-in reloads. The file holds only the decimal count.
    ''' </summary>
    Private Shared _attemptsFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RenraLia", "sec_audit.dat")

    ' -------------------------------------------------------------------------
    '  NEVER-BLOCK ALLOWLIST
    '  Any process whose lowercase name contains one of these tokens is
    '  unconditionally exempt from flagging, regardless of the suspicious list.
    ' -------------------------------------------------------------------------
    Private Shared ReadOnly _whitelist As String() = { ' ── Autodesk / Revit ecosystem ──────────────────────────────────────
        "revit", "acad", "autocad", "navisworks", "bim360", "autodesk",
        "inventor", "3dsmax", "maya", "fusion360", "civil3d", ' ── Microsoft dev / OS ──────────────────────────────────────────────
        "devenv", "msvsmon", "vshost", "vbexpress",
        "powershell", "pwsh", "cmd",
        "explorer", "taskmgr", "wireshark", "fiddler",
        "procexp", "processexplorer", ' ── Compilers / build tools ─────────────────────────────────────────
        "msbuild", "vbc", "csc", ' ── Editors / text processors ───────────────────────────────────────
        "notepad", "notepad++", "vscode", "code", "sublime_text", ' ── Utilities ───────────────────────────────────────────────────────
        "7z", "winrar", "winzip", ' ── OS background services ──────────────────────────────────────────
        "svchost", "conhost", "runtimebroker", "searchindexer", ' ── Other agents / system processes ─────────────────────────────────
        "everything", "agent", "lsass", "csrss"
    }

    ' -------------------------------------------------------------------------
    '  KNOWN REVERSE-ENGINEERING TOOLS
    ' -------------------------------------------------------------------------
    Private Shared ReadOnly _suspicious As String() = { ' ── Decompilers ──────────────────────────────────────────────────────
        "dnspy", "ilspy", "dotpeek", "reflector", ' ── Obfuscation removal ─────────────────────────────────────────────
        "de4dot", ' ── Other analysis tools ────────────────────────────────────────────
        "justdecompile", "pescan", "procmon"
    }

    Public Shared Sub PerformSecurityCheck()
        Try
            Dim isTampered As Boolean = False
            Dim tamperedProc As String = ""

            ' This is a snapshot, so a process started after this call is only seen by the next
            ' check.
            Dim processes As Process() = Process.GetProcesses()
            For Each p As Process In processes
                ' A process that exits during the scan can throw here; the empty catch skips just
                ' that process.
                Try
                    ' Matching is by lowercase substring, so every token in both lists must stay
                    ' lowercase to match.
                    Dim name = p.ProcessName.ToLower()

                    ' (1) Unconditionally exempt any whitelisted process.
                    Dim isWhitelisted As Boolean = False
                    For Each safe In _whitelist
                        If name.Contains(safe) Then
                            isWhitelisted = True : Exit For
                        End If
                    Next
                    ' The allowlist is checked first, so a name holding a token from both lists is
                    ' never flagged. A name containing both "code" and "ilspy" is one example.
                    If isWhitelisted Then Continue For

                    ' (2) Only flag processes that appear in the known RE-tool list.
                    Dim isSuspicious As Boolean = False
                    For Each bad In _suspicious
                        If name.Contains(bad) Then
                            isSuspicious = True
                            ' Only the first flagged process is named and reported. One check
                            ' raises the count by one, however many listed tools are running.
                            tamperedProc = name
                            Exit For
                        End If
                    Next

                    If isSuspicious Then
                        isTampered = True
                        Exit For
                    End If
                Catch
                End Try
            Next

            If isTampered Then
                RegisterTamperAttempt(tamperedProc)
            End If

        Catch ex As Exception
            ' Any failure in the scan is logged and swallowed, so the caller never sees an
            ' exception.
            Logger.Log("SecurityTracker.PerformSecurityCheck exception (ignored): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    '''   Records a tamper attempt and reports it:
    '''     Attempt 1  → warning dialog
    '''     Attempt 2+ → final warning dialog, then the process is ended
    ''' </summary>
    Private Shared Sub RegisterTamperAttempt(processName As String)
        ' ── Increment local attempt counter (persisted in sec_audit.dat) ─────
        Dim attemptCount As Integer = 0

        Try
            Dim dir = Path.GetDirectoryName(_attemptsFile)
            ' Created before reading so that the later write has a folder to land in.
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            If File.Exists(_attemptsFile) Then
                ' Unreadable or non-numeric content parses to 0, so the count written next is 1
                ' and the first-warning path runs again.
                Integer.TryParse(File.ReadAllText(_attemptsFile), attemptCount)
            End If
        Catch
            ' File system error — continue with count 0
        End Try

        ' From here the count is always at least 1, so exactly one of the two escalation branches
        ' below runs.
        attemptCount += 1

        Try
            File.WriteAllText(_attemptsFile, attemptCount.ToString())
        Catch
            ' Cannot write — tracking is best-effort
        End Try

        ' ── Local audit log ───────────────────────────────────────────────
        Logger.LogError(
            "SEC-001",
            $"Reverse-engineering tool detected: '{processName}' (attempt #{attemptCount})",
            $"Process: {processName}")

        ' ── Fire the server-side report ──────────────────────────────────────
        Task.Run(Async Function()
                     Try
                         ' The report is not awaited and its failures are dropped, so the dialogs
                         ' below never wait on the network. With no signed-in user or an empty
                         ' token, it is sent without credentials.
                         Dim client As New ApiClient()
                         If AuthManager.CurrentUser IsNot Nothing AndAlso Not String.IsNullOrEmpty(AuthManager.CurrentUser.AuthToken) Then
                             client.AuthToken = AuthManager.CurrentUser.AuthToken
                             client.UserId = AuthManager.CurrentUser.UserId
                         End If
                         Await client.ReportError(
                             $"SEC-001 — Reverse engineering tool detected: {processName}",
                             "revit://security/tamper-detection",
                             0, 0,
                             $"Process: {processName} | Attempt: {attemptCount}",
                             Logger.ErrorLogPath)
                     Catch
                     End Try
                 End Function)

        ' ── Escalation Logic ───────────────────────────────────────────────
        If attemptCount = 1 Then
            ' ── ATTEMPT 1: Singular warning dialog ───────────────────────────
            Try
                TaskDialog.Show("Security Warning — Albevex QC Suite",
                    $"Inspection software detected: '{processName}'.{Environment.NewLine}" &
                    "Reverse engineering of Albevex QC Suite is strictly prohibited " &
                    $"and violates the End User License Agreement.{Environment.NewLine}" &
                    "This incident has been reported. (Code: SEC-001)")
            Catch
            End Try
        ElseIf attemptCount >= 2 Then
            ' ── ATTEMPT 2+: Final warning then crash ───────────────────────────
            Try
                ' TaskDialog.Show is modal, so the process is ended only after this dialog is
                ' dismissed.
                TaskDialog.Show("Security Violation — Albevex QC Suite",
                    $"Repeated reverse-engineering attempts detected.{Environment.NewLine}" &
                    "This incident has been securely transmitted to the Albevex " &
                    $"maintenance team.{Environment.NewLine}Your organisation's licence access " &
                    "may be suspended. (Code: SEC-001)")
            Catch
            End Try

            Try
                ' This ends the whole host process, not just the add-in, so unsaved model changes
                ' are lost. Nothing here resets the count, so every later detection takes this
                ' branch.
                Process.GetCurrentProcess().Kill()
            Catch
            End Try
        End If
    End Sub
End Class
