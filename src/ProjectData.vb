' Kept apart from HealthCheckWindow so that AuthService can hold the list without loading WPF.
' ─── API Projects ─────────────────────────────────────────────────────────
Public Class ProjectData
    Public Property Name As String
    Public Property Id As String
    Public Property Code As String
    ''' <summary>
    ''' Used to match workshared documents to a backend project when the audit summary is sent.
    ''' </summary>
    Public Property SecretCode As String

    ''' <summary>
    ''' Display text for the project list, e.g. Name "Tower" and Code "T01" give "Tower (T01)".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name & " (" & Code & ")"
    End Function
End Class
