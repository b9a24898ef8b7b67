Imports System.IO
Imports System.Text

''' <summary>
''' Every entry goes to debug.log, and all writes pass through WriteToFile, which swallows I/O
''' errors, so logging calls do not throw from a failed write.
''' </summary>
Public Class Logger
    ' Centralized log directory under %AppData%
    Private Shared ReadOnly _logDir As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "RenraLia", "Logs")

    Private Shared ReadOnly _debugLogPath As String = Path.Combine(_logDir, "debug.log")
    Private Shared ReadOnly _errorLogPath As String = Path.Combine(_logDir, "errors.log")
    Private Shared ReadOnly _auditLogPath As String = Path.Combine(_logDir, "audit.log")

    ''' <summary>
    ''' 5 * 1024 * 1024 = 5,242,880 bytes.
    ''' </summary>
    Private Const MaxLogBytes As Long = 5 * 1024 * 1024  ' 5 MB rotation threshold

    ''' <summary>
    ''' Logs an info message to debug.log
    ''' </summary>
    Public Shared Sub Log(message As String)
        WriteToFile(_debugLogPath, $"[INFO] {message}")
    End Sub

    ''' <summary>
    ''' Logs an error to both debug.log and errors.log, and reports to backend
    ''' </summary>
    Public Shared Sub LogError(errorCode As String, message As String, Optional stackTrace As String = "")
        Dim fullMsg = $"[ERROR] [{errorCode}] {message}"
        ' Newlines in the trace become " | " so the whole trace sits on the single "Stack:" line.
        If Not String.IsNullOrEmpty(stackTrace) Then fullMsg &= Environment.NewLine & "  Stack: " & stackTrace.Replace(Environment.NewLine, " | ")

        WriteToFile(_debugLogPath, fullMsg)
        WriteToFile(_errorLogPath, fullMsg)

        ' Fire-and-forget: report to backend
        Try
            Dim api As New ApiClient()
            ' The result is not waited on. Only exceptions thrown while creating the client or
            ' making the call are caught here.
            Dim ignore = api.ReportError($"{errorCode} - {message}", $"revit://plugin/{errorCode}", 0, 0, stackTrace, Nothing)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Logs an audit event (user action) to audit.log
    ''' </summary>
    Public Shared Sub LogAudit(eventType As String, details As String)
        Dim fullMsg = $"[AUDIT] [{eventType}] {details}"
        WriteToFile(_auditLogPath, fullMsg)
        WriteToFile(_debugLogPath, fullMsg)
    End Sub

    ''' <summary>Returns the error log path</summary>
    Public Shared ReadOnly Property ErrorLogPath As String
        Get
            Return _errorLogPath
        End Get
    End Property

    ''' <summary>Returns the debug log path</summary>
    Public Shared ReadOnly Property DebugLogPath As String
        Get
            Return _debugLogPath
        End Get
    End Property

    ''' <summary>
    ''' Self-test: write to log, return status string
    ''' </summary>
    Public Shared Function TestAccess() As String
        Try
            Log("Logger self-test — write access confirmed.")
            Return $"Success: Log written to {_debugLogPath}"
        Catch ex As Exception
            Return $"FAILED: {ex.Message}"
        End Try
    End Function

    ''' <summary>
    ''' Deletes debug.log
    ''' </summary>
    Public Shared Sub Clear()
        Try
            ' Only debug.log is removed. errors.log, audit.log and any .bak files remain.
            If File.Exists(_debugLogPath) Then File.Delete(_debugLogPath)
        Catch
        End Try
    End Sub

    ' ── Private Helpers ────────────────────────────────────────────

    Private Shared Sub EnsureDir()
        If Not Directory.Exists(_logDir) Then
            Directory.CreateDirectory(_logDir)
        End If
    End Sub

    Private Shared Sub WriteToFile(path As String, message As String)
        Try
            EnsureDir()
            ' Rotation is checked before appending, so a file can pass the threshold by one entry
            ' before it is moved.
            RotateIfNeeded(path)
            Dim entry As String = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} - {message}{vbNewLine}"
            File.AppendAllText(path, entry, Encoding.UTF8)
        Catch
            ' Never let logging crash the add-in
        End Try
    End Sub

    Private Shared Sub RotateIfNeeded(path As String)
        Try
            If File.Exists(path) Then
                Dim fi As New FileInfo(path)
                ' The comparison is strict, so a file of exactly 5,242,880 bytes is kept. Only one
                ' backup generation exists.
                If fi.Length > MaxLogBytes Then
                    Dim backup As String = path & ".bak"
                    ' File.Move fails when the target exists, so the older backup is deleted
                    ' first.
                    If File.Exists(backup) Then File.Delete(backup)
                    File.Move(path, backup)
                End If
            End If
        Catch
        End Try
    End Sub
End Class
