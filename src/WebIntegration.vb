Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Threading.Tasks

Public Class WebIntegration

    ' DATA PAYLOAD STRUCTURE
    Public Class AuditPayload
        Public Property UserName As String
        Public Property LicenseType As String
        Public Property Timestamp As DateTime
        ''' <summary>
        ''' Properties serialize under their own names, and ClashResults left unset becomes null in
        ''' the JSON.
        ''' </summary>
        Public Property AuditReport As AuditLogic.AuditReport
        ' Clash results
        Public Property ClashResults As List(Of Object)
    End Class

    ' POST AUDIT DATA (simulated: nothing is sent)
    Public Shared Async Function PostAuditData(payload As AuditPayload) As Task(Of Boolean)
        Try
            ' Serialize the payload to JSON
            Dim jsonPayload As String = JsonConvert.SerializeObject(payload, Formatting.Indented)

            ' Placeholder simulation
            Await Task.Delay(1000)
            Return True
        Catch ex As Exception
            ' Every exception, including a serialization failure, ends here and reaches the caller
            ' only as False, with no detail.
            Return False ' Handle exception
        End Try
    End Function

End Class
