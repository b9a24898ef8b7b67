Imports RenraLia

Public Class TrackerAndLoggerTests
    ''' <summary>
    ''' Returns an empty string when the audit file is absent, so a deleted file compares equal to
    ''' "".
    ''' </summary>
    Private Shared Function Attempts() As String
        Dim f = Path.Combine(AppData, "sec_audit.dat")
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    ''' <summary>Runs a copy of sleep under the given process name while the check runs.</summary>
    Private Shared Sub CheckWhileRunning(name As String)
        Dim exe = Path.Combine(Path.GetTempPath(), name)
        ' The copy gives the sleep process the name under test, and overwriting lets repeated runs
        ' reuse the same path.
        File.Copy("/bin/sleep", exe, True)
        ' The argument of 30 keeps the process alive well past the check.
        Dim p = Process.Start(New ProcessStartInfo(exe, "30") With {.UseShellExecute = False})
        Try
            ' The short pause lets the process appear before the check scans for it.
            Threading.Thread.Sleep(200)
            SecurityTracker.PerformSecurityCheck()
        Finally
            ' Runs in Finally, so the process ends even if the check throws.
            p.Kill()
            p.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub AListedToolCountsOneAttemptAndAnAllowListedNameNothing()
        Api()
        ' Deleting the audit file makes the counts below start from nothing.
        File.Delete(Path.Combine(AppData, "sec_audit.dat"))
        CheckWhileRunning("ilspy-vscode")
        Assert.Equal("", Attempts())

        CheckWhileRunning("ilspyprobe")
        Assert.Equal("1", Attempts())
        Assert.Contains(WaitFor("report_error"), Function(r) CStr(r("message")).Contains("SEC-001"))
    End Sub

    <Fact>
    Public Sub LogErrorWritesBothLogsAndReportsIt()
        ' Counting first lets the later assertion expect exactly one new report.
        Dim before = WaitFor("report_error", 0).Count
        Logger.LogError("TST-001", "disk full", "line 1")
        Assert.Contains("[TST-001] disk full", File.ReadAllText(Logger.DebugLogPath))
        Assert.Contains("[TST-001] disk full", File.ReadAllText(Logger.ErrorLogPath))
        Assert.Equal("TST-001 - disk full", CStr(WaitFor("report_error", before + 1).Last()("message")))
    End Sub

    <Fact>
    Public Sub ADebugLogPastFiveMegabytesIsMovedToOneBackup()
        Logger.Log("start")
        ' Padding adds 5 × 1024 × 1024 = 5,242,880 bytes, pushing the log past the limit before
        ' the next write.
        File.AppendAllText(Logger.DebugLogPath, New String("x"c, 5 * 1024 * 1024))
        Logger.Log("after rotation")
        ' The backup holds the padding plus the "start" line, so it exceeds 5 MiB.
        Assert.True(New FileInfo(Logger.DebugLogPath & ".bak").Length > 5 * 1024 * 1024)
        Assert.True(New FileInfo(Logger.DebugLogPath).Length < 1000)
    End Sub
End Class
