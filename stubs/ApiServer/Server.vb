' Stand-in for the maker's API server and its sign-in service, which can't be had here.
' A small HttpListener server on 127.0.0.1 that keeps its state in memory and answers from what
' was posted, in the JSON shapes ApiClient reads. Accounts come from a file written by whoever
' starts it, one per line: email,password,name,role[,plan[,status]]. The plan is "free" unless the
' file says otherwise; check_license, a licence server, never answers valid.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Server
    Public Class Account
        Public Property Id As Integer
        Public Property Email As String
        Public Property Password As String
        Public Property Name As String
        Public Property Role As String
        Public Property Plan As String = "free"
        Public Property Status As String = "active"
        Public Property StartDate As DateTime = DateTime.Today
        Public Property HardwareId As String
        Public Property Token As String
    End Class

    ''' <summary>Actions each plan may take per account; any other plan has no limit.</summary>
    Private Shared ReadOnly FreeLimits As New Dictionary(Of String, Integer) From {{"audit", 3}, {"clash_scan", 3}, {"sync", 0}}

    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _lock As New Object()
    Public ReadOnly Property Accounts As New List(Of Account)
    Public ReadOnly Property Projects As New List(Of JObject)
    ''' <summary>Every action received, with its body, in order.</summary>
    Public ReadOnly Property Received As New List(Of Tuple(Of String, JObject))
    Public ReadOnly Property Files As New Dictionary(Of String, Byte())
    Public ReadOnly Property Syncs As New List(Of JObject)
    Public Property LatestVersion As String = "0.9.0"
    Public Property ForceUpdate As Boolean
    Private ReadOnly _usage As New Dictionary(Of String, Integer)
    Public ReadOnly Property Port As Integer

    Public Sub New(port As Integer, accountsFile As String)
        Me.Port = port
        For Each line In File.ReadAllLines(accountsFile).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#"))
            Dim f = line.Split(","c).Select(Function(x) x.Trim()).ToArray()
            Dim a As New Account With {.Id = Accounts.Count + 1, .Email = f(0), .Password = f(1), .Name = f(2), .Role = f(3)}
            If f.Length > 4 Then a.Plan = f(4)
            If f.Length > 5 Then a.Status = f(5)
            Accounts.Add(a)
        Next
        _listener.Prefixes.Add($"http://127.0.0.1:{port}/")
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub Serve()
        While _listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = _listener.GetContext()
            Catch
                Return
            End Try
            ThreadPool.QueueUserWorkItem(Sub() Handle(ctx))
        End While
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim status = 200
        Dim answer As JObject
        Try
            Dim path = ctx.Request.Url.AbsolutePath
            Dim action = If(path.EndsWith("check_version.php"), "check_version", ctx.Request.QueryString("action"))
            Dim raw = ReadRaw(ctx.Request)
            Dim body = ReadBody(ctx.Request.ContentType, raw)
            Dim token = If(ctx.Request.Headers("Authorization"), "").Replace("Bearer ", "")
            SyncLock _lock
                Received.Add(Tuple.Create(action, body))
                Dim user = Accounts.FirstOrDefault(Function(a) a.Token IsNot Nothing AndAlso a.Token = token)
                If user Is Nothing AndAlso Not {"login", "check_version", "get_banner", "report_error", "check_license"}.Contains(action) Then
                    status = 401
                    answer = New JObject From {{"success", False}, {"error", "unauthorized"}}
                Else
                    answer = Respond(action, body, user, ctx.Request, raw)
                End If
            End SyncLock
        Catch ex As Exception
            answer = New JObject From {{"success", False}, {"error", ex.Message}}
        End Try
        Dim bytes = Encoding.UTF8.GetBytes(answer.ToString(Formatting.None))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json"
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    Private Function Respond(action As String, body As JObject, user As Account, req As HttpListenerRequest, raw As Byte()) As JObject
        Select Case action
            Case "login"
                Dim a = Accounts.FirstOrDefault(Function(x) x.Email = CStr(body("email")) AndAlso x.Password = CStr(body("password")))
                If a Is Nothing Then Return Fail("invalid credentials")
                Dim hw = CStr(body("hardware_id"))
                If a.Token IsNot Nothing AndAlso a.HardwareId <> hw AndAlso Not CBool(If(body("force_logout"), False)) Then
                    Return New JObject From {{"success", False}, {"error", "session_active"}, {"msg", "Account is signed in on another device."}}
                End If
                a.HardwareId = hw
                a.Token = Guid.NewGuid().ToString("N")
                Return New JObject From {{"success", True}, {"user_id", a.Id}, {"role", a.Role}, {"name", a.Name}, {"plan", a.Plan},
                    {"status", a.Status}, {"expiry", DateTime.Today.AddDays(30).ToString("yyyy-MM-dd")}, {"StartDate", a.StartDate.ToString("yyyy-MM-dd")},
                    {"plan_config", New JObject From {{"qc", 1}, {"eng", If(a.Plan = "free", 0, 3)}}.ToString(Formatting.None)}, {"token", a.Token}}
            Case "logout"
                user.Token = Nothing
                Return Ok()
            Case "projects"
                Return New JObject From {{"success", True}, {"data", New JArray(Projects.Where(Function(p) CInt(p("owner")) = user.Id))}}
            Case "create_project"
                Dim p = New JObject From {{"id", Projects.Count + 1}, {"name", body("name")}, {"code", body("code")}, {"secret", body("secret")}, {"owner", user.Id}}
                Projects.Add(p)
                Return Ok()
            Case "delete_project"
                Return If(Projects.RemoveAll(Function(p) CInt(p("id")) = CInt(body("id")) AndAlso CInt(p("owner")) = user.Id) > 0, Ok(), Fail("no such project"))
            Case "create_member"
                Accounts.Add(New Account With {.Id = Accounts.Count + 1, .Email = CStr(body("email")), .Password = CStr(body("password")), .Name = CStr(body("name")), .Role = CStr(body("role"))})
                Return Ok()
            Case "add_access", "log_activity", "qc_summary", "unified_upload"
                Return Ok()
            Case "check_usage"
                Dim kind = CStr(body("action_type"))
                Dim key = user.Id & ":" & kind
                Dim used = If(_usage.ContainsKey(key), _usage(key), 0)
                If user.Plan = "free" AndAlso FreeLimits.ContainsKey(kind) AndAlso used >= FreeLimits(kind) Then
                    Return New JObject From {{"success", True}, {"limit_reached", True}, {"message", $"Free plan limit of {FreeLimits(kind)} reached for {kind}. Upgrade to continue."}}
                End If
                _usage(key) = used + 1
                Return New JObject From {{"success", True}, {"limit_reached", False}}
            Case "sync"
                Dim project = Projects.FirstOrDefault(Function(p) CInt(p("id")) = CInt(body("project_id")))
                If project Is Nothing OrElse CStr(project("secret")) <> CStr(body("secret_key")) Then Return Fail("project or secret key not recognised")
                Syncs.Add(body)
                Return New JObject From {{"success", True}, {"sync_id", Syncs.Count}}
            Case "upload_model"
                Return KeepFiles(req.ContentType, raw)
            Case "report_error"
                Return KeepFiles(req.ContentType, raw)
            Case "get_banner"
                Return New JObject From {{"success", True}, {"banner", ""}}
            Case "check_version"
                Dim asked = req.QueryString("version")
                Return New JObject From {{"success", True}, {"update_available", New Version(LatestVersion) > New Version(asked)},
                    {"latest", LatestVersion}, {"changelog", ""}, {"force_update", ForceUpdate}}
            Case "check_license"
                Return New JObject From {{"success", True}, {"valid", False}}
            Case Else
                Return Fail("unknown action")
        End Select
    End Function

    Private Shared Function Ok() As JObject
        Return New JObject From {{"success", True}}
    End Function

    Private Shared Function Fail(msg As String) As JObject
        Return New JObject From {{"success", False}, {"msg", msg}}
    End Function

    ''' <summary>Keeps the file parts of a multipart body under their file names.</summary>
    Private Function KeepFiles(contentType As String, raw As Byte()) As JObject
        For Each p In Multipart.Parse(contentType, raw).Where(Function(x) x.FileName IsNot Nothing)
            Files(p.FileName) = p.Data
        Next
        Return Ok()
    End Function

    Private Shared Function ReadRaw(req As HttpListenerRequest) As Byte()
        Using ms As New MemoryStream()
            req.InputStream.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>A JSON body as an object; a multipart body as its text fields.</summary>
    Private Shared Function ReadBody(contentType As String, raw As Byte()) As JObject
        If contentType IsNot Nothing AndAlso contentType.StartsWith("multipart/") Then
            Dim o As New JObject()
            For Each p In Multipart.Parse(contentType, raw).Where(Function(x) x.FileName Is Nothing)
                o(p.Name) = Encoding.UTF8.GetString(p.Data)
            Next
            Return o
        End If
        Dim text = Encoding.UTF8.GetString(raw)
        Return If(String.IsNullOrWhiteSpace(text), New JObject(), JObject.Parse(text))
    End Function
End Class
