' Wraps a JSON-over-HTTP backend for one signed-in user: Login stores the session fields and
' bearer token that later calls send, and each action method builds an anonymous object or
' multipart form and posts it to the shared root. Most calls go through PostAsync or GetAsync,
' which never throw and turn any network, status or parse failure into a JObject whose "success"
' is False, so callers only test that flag. UploadModel, ReportError and CheckVersion send their
' own requests on the same shared HttpClient. The debug properties keep the last raw request and
' response for inspection.
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class ApiClient
    ''' <summary>
    ''' Shared by every ApiClient instance, so the default Authorization header set in Login and
    ''' cleared in Logout affects requests from all instances.
    ''' </summary>
    Private Shared ReadOnly client As New HttpClient()
    ' RENRALIA_API, when set, replaces the fixed root, e.g. "http://127.0.0.1:8765/api/".
    Private ReadOnly ApiRoot As String = If(Environment.GetEnvironmentVariable("RENRALIA_API"), "https://api.example/api/")
    ''' <summary>
    ''' Ends in "action=" so that appending an action name, such as "login", gives the full endpoint
    ''' address.
    ''' </summary>
    Private BaseUrl As String = ApiRoot & "data.php?action="
    Private ReadOnly ErrorReportUrl As String = ApiRoot & "data.php?action=report_error"

    ''' <summary>
    ''' The five-minute limit covers every request on the shared client, including model uploads and
    ''' error reports with attachments.
    ''' </summary>
    Shared Sub New()
        client.Timeout = TimeSpan.FromMinutes(5)
    End Sub

    ' Session State
    Public Property UserId As Integer
    ''' <summary>
    ''' These session fields are filled only by a successful Login; UserId stays 0 until then and is
    ''' reset to 0 by Logout.
    ''' </summary>
    Public Property UserRole As String
    Public Property UserName As String
    Public Property AuthToken As String

    Public Property UserPlan As String
    Public Property UserStatus As String
    Public Property UserExpiry As DateTime?
    Public Property UserStartDate As DateTime?
    Public Property PlanConfig As JObject
    ' Payload Metadata
    Public Property Version As String = "0.9.0"
    Public Property Platform As String = "revit"

    ' Debug Access
    Public Property LastRequestJson As String
    Public Property LastResponseJson As String

    ' --- Public API Methods ---


    Public Async Function Login(email As String, password As String, Optional hardwareId As String = Nothing, Optional forceLogout As Boolean = False) As Task(Of Boolean)
        ' Serialized as JSON by PostAsync, so these member names become the request keys; a
        ' Nothing hardwareId is sent as JSON null.
        Dim data = New With {.email = email, .password = password, .hardware_id = hardwareId, .device_name = Environment.MachineName, .version = Me.Version, .platform = Me.Platform, .force_logout = forceLogout}
        Dim resp = Await PostAsync("login", data)

        ' A failed login returns False without touching the session fields, so values from an
        ' earlier login stay in place.
        If resp("success") IsNot Nothing AndAlso CBool(resp("success")) Then
            ' "user_id" wins when both keys are present; if neither is, UserId keeps its previous
            ' value.
            If resp("user_id") IsNot Nothing Then
                Me.UserId = CInt(resp("user_id"))
            ElseIf resp("id") IsNot Nothing Then ' Fallback
                Me.UserId = CInt(resp("id"))
            End If


            If resp("role") IsNot Nothing Then Me.UserRole = resp("role").ToString()
            If resp("name") IsNot Nothing Then Me.UserName = resp("name").ToString()
            If resp("plan") IsNot Nothing Then Me.UserPlan = resp("plan").ToString()
            If resp("status") IsNot Nothing Then Me.UserStatus = resp("status").ToString()

            ' The capitalized key is checked first; if "Expiry" exists but does not parse,
            ' "expiry" is not tried and UserExpiry keeps its old value.
            If resp("Expiry") IsNot Nothing Then
                Dim t As DateTime
                If DateTime.TryParse(resp("Expiry").ToString(), t) Then Me.UserExpiry = t
            ElseIf resp("expiry") IsNot Nothing Then
                Dim t As DateTime
                If DateTime.TryParse(resp("expiry").ToString(), t) Then Me.UserExpiry = t
            End If

            If resp("StartDate") IsNot Nothing Then
                Dim t As DateTime
                If DateTime.TryParse(resp("StartDate").ToString(), t) Then Me.UserStartDate = t
            End If

            ' ToString then parse accepts the config either as a nested object or as a string
            ' holding JSON; anything that is not an object is ignored and PlanConfig keeps its
            ' previous value.
            If resp("plan_config") IsNot Nothing Then
                Try
                    Me.PlanConfig = JObject.Parse(resp("plan_config").ToString())
                Catch
                End Try
            End If

            If resp("token") IsNot Nothing Then
                Me.AuthToken = resp("token").ToString()
                ' Setting the default header lets requests that do not add their own header still
                ' carry the token; PostAsync, GetAsync and the upload methods also attach it per
                ' request.
                client.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", Me.AuthToken)
            End If
            Return True
        End If
        Return False
    End Function


    Public Async Function Logout() As Task(Of Boolean)
        ' The post happens before the token is cleared, so the logout request still carries the
        ' bearer header; the local state is reset even when the server reports failure.
        Dim resp = Await PostAsync("logout", Nothing)
        Me.UserId = 0
        Me.AuthToken = Nothing
        client.DefaultRequestHeaders.Authorization = Nothing
        Return resp("success") IsNot Nothing AndAlso CBool(resp("success"))
    End Function


    Public Async Function GetBanner() As Task(Of JObject)
        Return Await GetAsync("get_banner")
    End Function

    Public Async Function CheckVersion() As Task(Of JObject)
        Try
            ' Swaps the action suffix for a separate script, so with Version "0.9.0" and Platform
            ' "revit" the request goes to the root followed by
            ' check_version.php?version=0.9.0&platform=revit.
            Dim url As String = BaseUrl.Replace("data.php?action=", "check_version.php") & "?version=" & Me.Version & "&platform=" & Me.Platform
            ' The HTTP status is not checked here; an error page that is not JSON makes
            ' JObject.Parse throw, and the catch reports it as a failure object.
            Dim response = Await client.GetAsync(url)
            Dim json = Await response.Content.ReadAsStringAsync()
            Return JObject.Parse(json)
        Catch ex As Exception
            Logger.Log("CheckVersion failed: " & ex.Message)
            Return New JObject From {{"success", False}, {"error", ex.Message}}
        End Try
    End Function

    Public Async Function CheckUsage(actionType As String) As Task(Of JObject)
        ' Sends the current UserId, which is 0 when no login has succeeded.
        Dim data = New With {.user_id = Me.UserId, .hardware_id = AuthManager.GetHardwareID(), .action_type = actionType}
        Return Await PostAsync("check_usage", data)
    End Function


    Public Async Function LogActivity(actionType As String, Optional details As String = "") As Task(Of JObject)
        Dim data = New With {.user_id = Me.UserId, .hardware_id = AuthManager.GetHardwareID(), .action_type = actionType, .details = details}
        Return Await PostAsync("log_activity", data)
    End Function


    Public Async Function GetProjects() As Task(Of List(Of Dictionary(Of String, Object)))
        Dim data = New With {.user_id = Me.UserId}
        Dim resp = Await PostAsync("projects", data)

        ' If "data" is missing, resp("data").ToString() throws and the catch returns an empty
        ' list, the same result as a failed request.
        If resp("success") IsNot Nothing AndAlso CBool(resp("success")) Then
            Try
                Return JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(resp("data").ToString())
            Catch
                Return New List(Of Dictionary(Of String, Object))()
            End Try
        End If
        Return New List(Of Dictionary(Of String, Object))()
    End Function


    Public Async Function CreateProject(name As String, code As String, secret As String) As Task(Of Boolean)
        Dim data = New With {.name = name, .code = code, .secret = secret}
        Dim resp = Await PostAsync("create_project", data)
        ' Network, HTTP and parse errors all arrive as "success" False from PostAsync, so this and
        ' the similar methods below just report False.
        Return resp("success") IsNot Nothing AndAlso CBool(resp("success"))
    End Function


    Public Async Function DeleteProject(id As Integer) As Task(Of Boolean)
        Dim data = New With {.id = id}
        Dim resp = Await PostAsync("delete_project", data)
        Return resp("success") IsNot Nothing AndAlso CBool(resp("success"))
    End Function


    Public Async Function InviteMember(name As String, email As String, password As String, role As String) As Task(Of Boolean)
        Dim data = New With {.name = name, .email = email, .password = password, .role = role}
        Dim resp = Await PostAsync("create_member", data)
        Return resp("success") IsNot Nothing AndAlso CBool(resp("success"))
    End Function


    Public Async Function AddAccess(projectId As Integer, userId As Integer, role As String) As Task(Of Boolean)
        Dim data = New With {.project_id = projectId, .user_id = userId, .role = role}
        Dim resp = Await PostAsync("add_access", data)
        Return resp("success") IsNot Nothing AndAlso CBool(resp("success"))
    End Function


    Public Async Function CheckLicense(licenseKey As String) As Task(Of String)
        Dim data = New With {.license_key = licenseKey}
        Dim resp = Await PostAsync("check_license", data)
        ' Returns the tier text only when both "success" and "valid" are true; every other outcome
        ' gives Nothing.
        If resp("success") IsNot Nothing AndAlso CBool(resp("success")) AndAlso CBool(resp("valid")) Then
            Return resp("tier").ToString()
        End If
        Return Nothing
    End Function

    Public Async Function Sync(projectId As String, secretKey As String, auditData As Object) As Task(Of Integer)
        Dim pid As Integer = 0
        ' TryParse leaves pid at 0 for text that is not a number, so "42" sends 42 and "abc" sends
        ' 0.
        Integer.TryParse(projectId, pid)

        Dim data = New With {
            .project_id = pid,
            .user_id = Me.UserId,
            .secret_key = secretKey,
            .audit_data = auditData
        }
        Dim resp = Await PostAsync("sync", data)
        ' Returns -1 both on failure and on a success reply that has no "sync_id", so callers
        ' cannot tell those cases apart.
        If resp("success") IsNot Nothing AndAlso CBool(resp("success")) Then
            If resp("sync_id") IsNot Nothing Then Return CInt(resp("sync_id"))
        Else
            Logger.Log("Sync Failed MSG: " & If(resp("msg") IsNot Nothing, resp("msg").ToString(), "No Message"))
        End If
        Return -1
    End Function


    Public Async Function UploadModel(projectId As Integer, secretKey As String, syncId As Integer, filePath As String) As Task(Of Boolean)
        Try
            If Not IO.File.Exists(filePath) Then
                Logger.Log("UploadModel: File not found at " & filePath)
                Return False
            End If

            Dim form = New Net.Http.MultipartFormDataContent()
            form.Add(New Net.Http.StringContent(projectId.ToString()), "project_id")
            form.Add(New Net.Http.StringContent(Me.UserId.ToString()), "user_id")
            form.Add(New Net.Http.StringContent(secretKey), "secret_key")
            form.Add(New Net.Http.StringContent(syncId.ToString()), "sync_id")

            ' The Using block keeps the file open until the send finishes and then releases it.
            Using stream = IO.File.OpenRead(filePath)
                Dim content = New Net.Http.StreamContent(stream)
                content.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/octet-stream")
                form.Add(content, "model_file", IO.Path.GetFileName(filePath))

                Dim url = Me.BaseUrl & "upload_model"
                Dim request As New HttpRequestMessage(HttpMethod.Post, url)
                request.Content = form
                ' Attached per request because this request bypasses PostAsync.
                If Not String.IsNullOrEmpty(Me.AuthToken) Then
                    request.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", Me.AuthToken)
                End If

                Dim response = Await client.SendAsync(request)
                Dim respStr = Await response.Content.ReadAsStringAsync()
                Logger.Log("UploadModel Response: " & respStr)

                If response.IsSuccessStatusCode Then
                    Try
                        Dim json As JObject = JObject.Parse(respStr)
                        ' Accepts either a JSON true, whose text "True" lowercases to "true", or
                        ' the value 1 or "1".
                        Dim successVal As Boolean = (json("success") IsNot Nothing AndAlso (json("success").ToString().ToLower() = "true" OrElse json("success").ToString() = "1"))
                        Return successVal
                    Catch
                        Return False
                    End Try
                Else
                    Logger.Log("UploadModel HTTP Error: " & response.StatusCode)
                    Return False
                End If
            End Using
        Catch ex As Exception
            Logger.Log("UploadModel Exception: " & ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Error reports always go to ErrorReportUrl, not to anything built from BaseUrl.
    ''' Null text arguments are sent as empty strings.
    ''' </summary>
    Public Async Function ReportError(message As String, url As String, line As Integer, col As Integer, stack As String, Optional logFilePath As String = Nothing) As Task(Of Boolean)
        Try
            ' Prepare data
            Dim form = New MultipartFormDataContent()
            form.Add(New StringContent(If(message, "")), "message")
            form.Add(New StringContent(If(url, "")), "url")
            form.Add(New StringContent(line.ToString()), "line")
            form.Add(New StringContent(col.ToString()), "col")
            form.Add(New StringContent(If(stack, "")), "stack")

            ' Optional file upload
            If Not String.IsNullOrEmpty(logFilePath) AndAlso System.IO.File.Exists(logFilePath) Then
                Try
                    ' The whole log is read into memory; any read failure is ignored and the
                    ' report is still sent without the attachment.
                    Dim fileBytes As Byte() = System.IO.File.ReadAllBytes(logFilePath)
                    Dim fileContent = New ByteArrayContent(fileBytes)
                    fileContent.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("text/plain")
                    form.Add(fileContent, "file", System.IO.Path.GetFileName(logFilePath))
                Catch
                    ' Log file read error silently
                End Try
            End If

            ' Send request
            Dim req = New HttpRequestMessage(HttpMethod.Post, ErrorReportUrl)
            req.Content = form
            If Not String.IsNullOrEmpty(AuthToken) Then
                req.Headers.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", AuthToken)
            End If
            Dim response = Await client.SendAsync(req)
            Dim respText = Await response.Content.ReadAsStringAsync()

            ' Log the response
            Logger.Log("ReportError response: " & respText)

            ' Parse the JSON and return success status
            Dim respObj = JObject.Parse(respText)
            ' Text that is not JSON makes JObject.Parse throw, which lands in the catch and ends
            ' in a False result.
            Return respObj("success") IsNot Nothing AndAlso CBool(respObj("success"))
        Catch ex As Exception
            Logger.Log("ReportError FAILED: " & ex.Message)
        End Try

        ' If any exception occurs, indicate failure
        Return False
    End Function


    ' --- Private Transport Methods ---

    Friend Async Function PostAsync(action As String, data As Object) As Task(Of JObject)
        ' Every failure path returns a JObject instead of throwing, which lets callers index
        ' resp("success") without a null check.
        Try
            ' With no data the body is an empty JSON object, as Logout relies on.
            Dim requestJson As String = "{}"
            If data IsNot Nothing Then
                requestJson = JsonConvert.SerializeObject(data)
            End If
            LastRequestJson = requestJson
            Logger.Log("POST " & action & " Payload Size: " & requestJson.Length & " chars")

            Dim content = New StringContent(requestJson, Encoding.UTF8, "application/json")
            Dim req = New HttpRequestMessage(HttpMethod.Post, BaseUrl & action)
            req.Content = content

            If Not String.IsNullOrEmpty(Me.AuthToken) Then
                req.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", Me.AuthToken)
            End If

            Dim response As HttpResponseMessage = Await client.SendAsync(req)

            ' On a non-2xx status the body is never read, so any error message from the server is
            ' dropped and only the status goes into "error".
            If Not response.IsSuccessStatusCode Then
                Return New JObject From {{"success", False}, {"error", "HTTP " & response.StatusCode}}
            End If

            Dim json As String = Await response.Content.ReadAsStringAsync()
            LastResponseJson = json
            ' The login reply carries the token, so only its logged text is replaced;
            ' LastResponseJson still holds the full reply.
            Logger.Log("POST " & action & " Response: " & If(action = "login", "[redacted]", json))

            Try
                Return JObject.Parse(json)
            Catch ex As JsonReaderException
                ' The raw text is returned under "raw" so a caller can inspect a reply that is not
                ' a JSON object.
                Return New JObject From {{"success", False}, {"error", "Invalid JSON Format"}, {"raw", json}}
            End Try
        Catch ex As Exception
            Return New JObject From {{"success", False}, {"error", ex.Message}}
        End Try
    End Function

    ''' <summary>
    ''' Mirrors PostAsync without a body and with the same failure envelope, but it logs every reply
    ''' in full.
    ''' </summary>
    Private Async Function GetAsync(action As String) As Task(Of JObject)
        Try
            Logger.Log("GET " & action)
            Dim req = New HttpRequestMessage(HttpMethod.Get, BaseUrl & action)
            If Not String.IsNullOrEmpty(Me.AuthToken) Then
                req.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", Me.AuthToken)
            End If
            Dim response As HttpResponseMessage = Await client.SendAsync(req)

            If Not response.IsSuccessStatusCode Then
                Return New JObject From {{"success", False}, {"error", "HTTP " & response.StatusCode}}
            End If

            Dim json As String = Await response.Content.ReadAsStringAsync()
            LastResponseJson = json
            Logger.Log("GET " & action & " Response: " & json)
            Try
                Return JObject.Parse(json)
            Catch ex As JsonReaderException
                Return New JObject From {{"success", False}, {"error", "Invalid JSON Format"}, {"raw", json}}
            End Try


        Catch ex As Exception
            Return New JObject From {{"success", False}, {"error", ex.Message}}

        End Try
    End Function
End Class
