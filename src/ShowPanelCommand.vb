' Toggles the dockable pane with a fixed GUID: hides it when shown; otherwise shows it, runs a
' security check and, if a user is signed in, starts a panel_opened activity log.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.Attributes

<Transaction(TransactionMode.Manual)>
Public Class ShowPanelCommand
    Implements IExternalCommand

    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
        ' The pane is found only by this id, so it must equal the id it was registered under.
        Dim dockablePaneId As New DockablePaneId(New Guid("D7D5D1D3-1D2D-4D5D-8D7D-9D0D1D2D3D4D"))
        Dim pane = commandData.Application.GetDockablePane(dockablePaneId)

        If pane.IsShown() Then
            pane.Hide()
        Else
            pane.Show()

            ' Security check on panel open
            SecurityTracker.PerformSecurityCheck()

            ' Log activity
            Try
                Dim api As New ApiClient()
                If AuthManager.CurrentUser IsNot Nothing Then
                    api.AuthToken = AuthManager.CurrentUser.AuthToken
                    api.UserId = AuthManager.CurrentUser.UserId
                    ' The task is not awaited, so the command returns without waiting for the log
                    ' call.
                    Dim task = api.LogActivity("panel_opened", "User opened the QC Side Panel")
                End If
            Catch ex As Exception
                ' Logging failure is non-critical
            End Try
        End If

        Return Result.Succeeded
    End Function
End Class
