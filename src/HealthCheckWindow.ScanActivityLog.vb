' Posts a clash_scan activity record carrying the scan mode and clash count, attaching the current
' user's token and ID when someone is signed in.
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Windows.Controls
Imports System.Windows.Media.Effects

Partial Public Class HealthCheckWindow

    Partial Friend NotInheritable Class ClashScanActivity

        Friend Async Function LogAsync() As Task
            Dim api As New ApiClient()
            If AuthManager.CurrentUser IsNot Nothing Then
                api.AuthToken = AuthManager.CurrentUser.AuthToken
                api.UserId = AuthManager.CurrentUser.UserId
            End If
            Try
                Await api.LogActivity("clash_scan", $"Mode: {Me.Scan.Mode}, Count: {Me.Clashes.Count}")
            Catch ex As Exception
                ' A failed post is only logged and never rethrown, so callers awaiting this method
                ' are unaffected.
                Logger.LogError("API-002", "Activity log POST failed (clash_scan): " & ex.Message, ex.StackTrace)
            End Try
        End Function
    End Class
End Class
