Imports System.Net
Imports RenraLia

''' <summary>
''' Drives ApiClient and AuthManager against the local server that Api() and SignIn start. It covers
''' login, device sessions, project sync and upload, error reports, usage limits, HTTP and non-JSON
''' answers, and auto-login. Tests run one at a time because they share that server, the
''' RENRALIA_API variable and the saved session on disk.
''' </summary>
Public Class ApiClientTests
    <Fact>
    Public Sub LoginFillsTheSessionAndAWrongPasswordFails()
        Api()
        Dim client As New ApiClient()
        Assert.False(client.Login("pro@test.example", "wrong", AuthManager.GetHardwareID()).Result)
        ' The wrong password is tried first and must fail. The retry passes True as the fourth
        ' argument and succeeds, and the client then carries the pro account's admin role and
        ' monthly plan from the accounts file that Api() writes.
        Assert.True(client.Login("pro@test.example", "pw", AuthManager.GetHardwareID(), True).Result)
        Assert.Equal(2, client.UserId)
        Assert.Equal("admin", client.UserRole)
        Assert.Equal("monthly", client.UserPlan)
        Assert.False(String.IsNullOrEmpty(client.AuthToken))
    End Sub

    <Fact>
    Public Sub ASecondDeviceSeesSessionActiveUntilItForcesLogout()
        SignIn("pro@test.example")
        Dim other As New ApiClient()
        ' SignIn already holds a session for this account on this machine's hardware ID. A login
        ' from another device ID is therefore refused with a session_active answer until it passes
        ' True as the fourth argument.
        Assert.False(other.Login("pro@test.example", "pw", "another-device").Result)
        Assert.Contains("session_active", other.LastResponseJson)
        Assert.True(other.Login("pro@test.example", "pw", "another-device", True).Result)
    End Sub

    <Fact>
    Public Sub ProjectsSyncAndModelUpload()
        Dim client = SignIn("free@test.example")
        Assert.True(client.CreateProject("Tower", "T01", "s3cret").Result)
        Dim project = client.GetProjects().Result.Single(Function(p) CStr(p("code")) = "T01")
        Assert.Equal("Tower", CStr(project("name")))

        ' Sync takes the project id as text plus the project's password. A positive number is the
        ' new sync id, and a wrong password gives -1 instead.
        Dim syncId = client.Sync(project("id").ToString(), "s3cret", New With {.Score = 90}).Result
        Assert.True(syncId > 0)
        Assert.Equal(-1, client.Sync(project("id").ToString(), "wrong", Nothing).Result)

        Dim model = Path.Combine(Path.GetTempPath(), "model_upload.fbx")
        File.WriteAllBytes(model, {1, 2, 3, 255})
        Assert.True(client.UploadModel(CInt(project("id")), "s3cret", syncId, model).Result)
        ' The server keeps uploaded bytes under the file's name, so the four bytes written above
        ' must come back unchanged.
        Assert.Equal({1, 2, 3, 255}, Api().Files("model_upload.fbx"))
    End Sub

    <Fact>
    Public Sub ReportErrorAttachesTheLogFile()
        Api()
        Dim log = Path.Combine(Path.GetTempPath(), "attached_errors.log")
        File.WriteAllText(log, "stack here")
        ' The last argument is a file path whose text reaches the server as an attachment. The
        ' message is recorded under report_error, which WaitFor polls for.
        Assert.True(New ApiClient().ReportError("boom", "revit://x", 1, 2, "trace", log).Result)
        Assert.Equal("stack here", Text.Encoding.UTF8.GetString(Api().Files("attached_errors.log")))
        Assert.Equal("boom", CStr(WaitFor("report_error").Last()("message")))
    End Sub

    <Fact>
    Public Sub CheckUsageReportsASpentLimit()
        Dim client = SignIn("free@test.example")
        ' For the free account the sync limit is already spent and the answer carries an upgrade
        ' message, while log_activity stays open.
        Dim answer = client.CheckUsage("sync").Result
        Assert.True(CBool(answer("limit_reached")))
        Assert.Contains("Upgrade", CStr(answer("message")))
        Assert.False(CBool(client.CheckUsage("log_activity").Result("limit_reached")))
    End Sub

    <Fact>
    Public Sub WithoutAValidTokenTheAnswerIsHttp401()
        Api()
        Dim client As New ApiClient() With {.AuthToken = "not-a-token"}
        ' A rejected token comes back as an answer whose error entry reads HTTP 401, not as a
        ' thrown exception.
        Assert.Equal("HTTP 401", CStr(client.CheckUsage("audit").Result("error")))
    End Sub

    <Fact>
    Public Sub ANonJsonBodyComesBackRaw()
        ' The variable is saved here and restored in Finally because Api() sets it only when it
        ' first starts the server. If it were left pointing at this closed listener, later tests
        ' would fail.
        Dim previous = Environment.GetEnvironmentVariable("RENRALIA_API")
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & FreePort() & "/")
        listener.Start()
        Try
            Environment.SetEnvironmentVariable("RENRALIA_API", listener.Prefixes.First() & "api/")
            ' The request must already be pending before GetContext, which blocks until a request
            ' arrives. The reply is plain text, so the client returns success False with the body
            ' under raw.
            Dim pending = New ApiClient().GetBanner()
            Dim ctx = listener.GetContext()
            Dim bytes = Text.Encoding.UTF8.GetBytes("Fatal error: database down")
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
            Dim answer = pending.Result
            Assert.False(CBool(answer("success")))
            Assert.Equal("Fatal error: database down", CStr(answer("raw")))
        Finally
            listener.Close()
            Environment.SetEnvironmentVariable("RENRALIA_API", previous)
        End Try
    End Sub

    <Fact>
    Public Sub AutoLoginSignsARememberedSessionInAgainAndKeepsItsStartDate()
        Dim client = SignIn("pro@test.example")
        Dim started = New DateTime(2025, 3, 1)
        ' The session is saved again with remember-me on, the password and a fixed start date,
        ' which gives TryAutoLogin something to sign in with.
        AuthManager.Login("pro@test.example", client.AuthToken, client.UserId, "admin", "Pro User", True, "monthly", "active", Nothing, "pw", "{}", started)
        Dim oldToken = client.AuthToken

        Assert.True(AuthManager.TryAutoLogin().Result)
        Assert.NotEqual(oldToken, AuthManager.CurrentUser.AuthToken)
        ' Auto-login gets a fresh token from the server but keeps the stored start date.
        Assert.Equal(started, AuthManager.CurrentUser.StartDate)
        Assert.True(AuthManager.IsAuthenticated())
    End Sub
End Class
