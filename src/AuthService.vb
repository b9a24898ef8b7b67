Imports Newtonsoft.Json.Linq

''' <summary>
''' The backend projects the signed-in user can reach, and the audit summary sent after a full
''' audit. The QC Suite window hands the project list on when it loads it.
''' </summary>
Public Class AuthService
    ''' <summary>The backend projects as the window listed them; Nothing until it has.</summary>
    Public Shared Property ProjectsApi As List(Of ProjectData)

    ''' <summary>Maps each project's secret code to its id, from ProjectsApi.</summary>
    Public Shared ReadOnly Property ProjectIdsBySecretCode As Dictionary(Of String, String)
        Get
            If ProjectsApi Is Nothing Then Return Nothing
            Dim map As New Dictionary(Of String, String)
            For Each p In ProjectsApi
                If Not String.IsNullOrEmpty(p.SecretCode) Then map(p.SecretCode) = p.Id
            Next
            Return map
        End Get
    End Property

    ''' <summary>
    ''' Sends the audit summary to the API as the current user. Failures come back in the answer,
    ''' which is logged, so the audit never sees them.
    ''' </summary>
    Public Shared Async Function SendQcSummary(score As Integer, warnings As Integer, fails As Integer, cad As Integer, inPlace As Integer, unused As Integer, firm As String, Optional platform As String = "revit", Optional softwareVersion As String = "") As Task
        Dim api As New ApiClient()
        If AuthManager.CurrentUser IsNot Nothing Then
            api.AuthToken = AuthManager.CurrentUser.AuthToken
            api.UserId = AuthManager.CurrentUser.UserId
        End If
        Dim data = New With {.user_id = api.UserId, .score = score, .warnings = warnings, .fails = fails, .cad = cad, .in_place = inPlace, .unused = unused, .firm = firm, .platform = platform, .version = softwareVersion}
        Dim resp As JObject = Await api.PostAsync("qc_summary", data)
        If resp("success") Is Nothing OrElse Not CBool(resp("success")) Then Logger.Log("QC summary not sent: " & If(resp("error"), "").ToString())
    End Function
End Class
