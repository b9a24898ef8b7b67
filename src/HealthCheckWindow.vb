Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Diagnostics
Imports System.Linq
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Windows.Interop
Imports Microsoft.Win32

Partial Public Class HealthCheckWindow

#Region "Project Logic"

    ' Populate Projects (API Only)
    Private Async Function PopulateProjectsApi() As Task
        ' A client is built for each call, and the signed-in user's token and id are copied onto
        ' it only when a user exists.
        Dim api = New ApiClient()
        If AuthManager.CurrentUser IsNot Nothing Then
            api.AuthToken = AuthManager.CurrentUser.AuthToken
            api.UserId = AuthManager.CurrentUser.UserId
        End If
        Dim projectList = New List(Of ProjectData)()
        ' dataFetched stays False when the request throws, returns Nothing or returns an empty
        ' list, and that is what lets the local-cache fallback below take over.
        Dim dataFetched = False

        Try
            LogToUi("Fetching Projects...", False)
            Dim res = Await api.GetProjects()
            If res IsNot Nothing AndAlso res.Count > 0 Then
                ' Once this is set, the fallback is skipped even if a later entry throws, so the
                ' list then holds only the projects read before the error.
                dataFetched = True
                LogToUi("Projects Found " & CStr(res.Count), False)
                ' The cache is rebuilt from this response alone, so clearing it first keeps
                ' projects from an earlier fetch from lingering or being duplicated.
                If AuthManager.CurrentUser.CachedProjects Is Nothing Then
                    AuthManager.CurrentUser.CachedProjects = New List(Of AuthManager.ProjectCacheItem)()
                Else
                    AuthManager.CurrentUser.CachedProjects.Clear()
                End If

                For Each p In res
                    ' Missing keys fall back to "Unknown", "N/A", "0" and an empty secret, so a
                    ' partial record still yields a selectable row.
                    Dim name = "Unknown"
                    Dim code = "N/A"
                    Dim secret = ""
                    Dim id = "0"
                    If p.ContainsKey("name") Then name = p("name").ToString()
                    If p.ContainsKey("code") Then code = p("code").ToString()
                    If p.ContainsKey("id") Then id = p("id").ToString()

                    ' The secret comes from the first of four keys, checked in this order, that
                    ' holds a non-empty value; for example, a record with an empty "secret" and a
                    ' filled "secret_key" takes the "secret_key" value.
                    If p.ContainsKey("secret") AndAlso Not String.IsNullOrEmpty(p("secret").ToString()) Then
                        secret = p("secret").ToString()
                    ElseIf p.ContainsKey("secret_key") AndAlso Not String.IsNullOrEmpty(p("secret_key").ToString()) Then
                        secret = p("secret_key").ToString()
                    ElseIf p.ContainsKey("secret_code") AndAlso Not String.IsNullOrEmpty(p("secret_code").ToString()) Then
                        secret = p("secret_code").ToString()
                    ElseIf p.ContainsKey("project_secret") AndAlso Not String.IsNullOrEmpty(p("project_secret").ToString()) Then
                        secret = p("project_secret").ToString()
                    End If

                    ' The same four values go to both lists, so a later load from the cache
                    ' produces the same ProjectData as this fetch.
                    projectList.Add(New ProjectData With {.Name = name, .Id = id, .Code = code, .SecretCode = secret})
                    AuthManager.CurrentUser.CachedProjects.Add(New AuthManager.ProjectCacheItem With {.Name = name, .Id = id, .Code = code, .Secret = secret})
                Next

                ' The session is saved once, after every project has been added to the cache.
                AuthManager.SaveSession()
                LogToUi("Project Data Cached Locally.", False)
            End If
        Catch ex As Exception
            ' The error is logged instead of rethrown, so the fallback and the combo box binding
            ' still run.
            LogToUi("API Fetch Failed " & ex.Message, True)
        End Try

        ' Fallback
        If Not dataFetched AndAlso AuthManager.CurrentUser IsNot Nothing AndAlso AuthManager.CurrentUser.CachedProjects IsNot Nothing AndAlso AuthManager.CurrentUser.CachedProjects.Count > 0 Then
            LogToUi("Loading " & AuthManager.CurrentUser.CachedProjects.Count & " Projects from Local Cache.", False)
            projectList.Clear()
            For Each cached In AuthManager.CurrentUser.CachedProjects
                projectList.Add(New ProjectData With {.Name = cached.Name, .Id = cached.Id, .Code = cached.Code, .SecretCode = cached.Secret})
            Next
        End If

        ' The same list instance is published here and bound to the combo box below.
        AuthService.ProjectsApi = projectList

        ' FindName gives Nothing when no element has that name, and TryCast gives Nothing for a
        ' different control type; in both cases binding is skipped.
        Dim cmbProj = TryCast(FindName("CmbProjects"), System.Windows.Controls.ComboBox)
        If cmbProj IsNot Nothing Then
            cmbProj.ItemsSource = projectList
            cmbProj.DisplayMemberPath = "Name"
            ' The first project is preselected, and an empty list leaves nothing selected.
            If projectList.Count > 0 Then cmbProj.SelectedIndex = 0
        End If
    End Function

#End Region

#Region "Update Logic"

    ''' <summary>
    ''' Local role rules are checked first, then the server's usage limits. Each refusal shows a
    ''' notification and returns False; every other path returns True, including any exception
    ''' caught below.
    ''' </summary>
    Private Async Function IsAllowed(actionType As String) As Task(Of Boolean)
        Try
            If AuthManager.CurrentUser IsNot Nothing Then
                ' The role is lower-cased so the comparisons are case-insensitive. A Nothing role
                ' throws here and ends in the Catch, which returns True.
                Dim myRole As String = AuthManager.CurrentUser.UserRole.ToLower()

                ' Logic for 'Engineer' and 'Client'
                If myRole = "engineer" OrElse myRole = "client" Then
                    ' If they try to Sync, Export, or Generate reports
                    If Not (actionType <> "sync" AndAlso Not actionType.Contains("report")) OrElse actionType.Contains("export") Then
                        ' The test above denies "sync", any action containing "report" and any
                        ' containing "export". For example, "run" passes, while "pdf_report" is
                        ' denied. These checks on actionType are case-sensitive.
                        ShowNotification("Permission Denied", "Your role (" & myRole & ") is not authorized for " & actionType, "warning")
                        Return False
                    End If
                End If

                ' Only clients are barred from "run"; engineers reach the usage check.
                If myRole = "client" AndAlso actionType = "run" Then
                    ShowNotification("Permission Denied", "Clients cannot start new audits.", "warning")
                    Return False
                End If
            End If

            ' Check usage limits
            Dim api As New ApiClient()
            Dim statusObj = Await api.CheckUsage(actionType)

            ' An error mentioning "401" ends the session: the user is logged out and this window
            ' closes before False is returned.
            If statusObj("error") IsNot Nothing AndAlso statusObj("error").ToString().Contains("401") Then
                ShowNotification("Access Denied", "Your session has expired or you logged in elsewhere.", "danger")
                ' Force logout
                AuthManager.Logout()
                Me.Close()
                Return False
            End If

            If statusObj("limit_reached") IsNot Nothing AndAlso CBool(statusObj("limit_reached")) Then
                ' The server's message is preferred, with a generic text when it sends none.
                Dim msg = If(statusObj("message") IsNot Nothing, statusObj("message").ToString(), "You have reached your subscription limit for this action.")
                ShowNotification("Limit Reached", msg, "warning")
                ' The upgrade prompt appears only when the message mentions "upgrade", in any
                ' letter case.
                If msg.ToLower().Contains("upgrade") Then ShowUpgradePrompt(msg)
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Fail open
            Return True
        End Try
    End Function
    ''' <summary>
    ''' As an Async Sub it cannot be awaited, and its empty Catch swallows every failure, so a
    ''' failed version check stays silent.
    ''' </summary>
    Private Async Sub SyncWithUpdateServer()
        Try
            Dim api As New ApiClient()
            Dim res = Await api.CheckVersion()
            If res("success") IsNot Nothing AndAlso CBool(res("success")) Then
                If res("update_available") IsNot Nothing AndAlso CBool(res("update_available")) Then
                    Dim latest As String = res("latest").ToString()
                    Dim changelog As String = String.Format("A new version ({0}) is available!{1}Changelog: {2}", latest, vbCrLf, res("changelog"))

                    ' A forced update shows a modal Revit dialog that includes the changelog.
                    ' Otherwise a notification shows only the version number.
                    If res("force_update") IsNot Nothing AndAlso CBool(res("force_update")) Then
                        TaskDialog.Show("Critical Update Required", changelog & vbCrLf & vbCrLf & "Please update the plugin to continue.")
                    Else
                        ShowNotification("Update Available", String.Format("Version {0} is ready for download.", latest), "info")
                    End If
                End If
            End If
        Catch
        End Try
    End Sub

#End Region

#Region "History Syncing"

    ' Log Scan Activity to Cloud
    Private Async Function LogActivityToCloud() As Task
        Try
            Dim api As New ApiClient()
            If AuthManager.CurrentUser IsNot Nothing Then
                api.AuthToken = AuthManager.CurrentUser.AuthToken
                api.UserId = AuthManager.CurrentUser.UserId
            End If
            ' This reads _auditReport, so it needs a finished audit; if _auditReport is Nothing,
            ' the resulting exception is caught and logged below.
            Await api.LogActivity("audit", "Score: " & CStr(_auditReport.Score))
        Catch ex As Exception
            ' Failures are logged under API-002 and not rethrown, so a failed upload never
            ' interrupts the scan that called it.
            Logger.LogError("API-002", "Activity log POST failed (audit): " & ex.Message, ex.StackTrace)
        End Try
    End Function

#End Region

End Class
