Imports Newtonsoft.Json.Linq
Imports RenraLia.ClashDetective

''' <summary>
''' Uploads every clash of a scan to the maker's API for global learning, labelled with its source.
''' </summary>
Public Class UnifiedKnowledge
    ''' <summary>
    ''' Sends name, element ids, distance and status of each clash as the current user, when there
    ''' is one. Runs beside the scan, so any failure is only logged.
    ''' </summary>
    Public Shared Async Function UploadLocalClashesAsync(clashes As List(Of ClashResult), source As String) As Task
        Try
            Dim api As New ApiClient()
            If AuthManager.CurrentUser IsNot Nothing Then
                api.AuthToken = AuthManager.CurrentUser.AuthToken
                api.UserId = AuthManager.CurrentUser.UserId
            End If
            Dim items = clashes.Select(Function(c) New With {.name = c.Name, .element_a = c.ElementA_Id?.IntegerValue, .element_b = c.ElementB_Id?.IntegerValue, .distance = c.Distance, .status = c.Status.ToString()}).ToList()
            Dim resp As JObject = Await api.PostAsync("unified_upload", New With {.user_id = api.UserId, .source = source, .clashes = items})
            If resp("success") Is Nothing OrElse Not CBool(resp("success")) Then Logger.Log("Unified upload failed: " & If(resp("error"), "").ToString())
        Catch ex As Exception
            Logger.Log("Unified upload failed: " & ex.Message)
        End Try
    End Function
End Class
