' Runs the sign-in dialog. It checks the typed email and password, then calls the API client's
' Login with this machine's hardware ID. On success it passes the returned token, role, plan and
' other fields to AuthManager and closes with DialogResult True. If the first attempt fails and
' the response mentions session_active, a Revit task dialog offers to retry with the force flag.
' SetBusy locks the buttons during an attempt, and each exit that leaves the window open unlocks
' them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Diagnostics
Imports Autodesk.Revit.UI

Public Class LoginWindow
    Private Const RegisterUrl As String = "https://portal.example/register"
    Private Const LegalUrl As String = "https://portal.example/legal"

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Async Sub BtnLogin_Click(sender As Object, e As RoutedEventArgs)
        Dim email As String = TxtEmail.Text.Trim()
        Dim password As String = TxtPassword.Password.Trim()

        ' Both values are trimmed first, so input made only of whitespace counts as empty.
        If String.IsNullOrEmpty(email) OrElse String.IsNullOrEmpty(password) Then
            TxtStatus.Text = "Please enter your email and password."
            Return
        End If

        ' The presence of an @ sign is the only format check made here.
        If Not email.Contains("@") Then
            TxtStatus.Text = "Please enter a valid email address."
            Return
        End If

        ' Disabling the buttons keeps a second click from starting an overlapping login while the
        ' await is pending.
        SetBusy(True, "Logging in...")

        Try
            Dim api As New ApiClient()
            Dim hardwareId As String = AuthManager.GetHardwareID()
            Dim success As Boolean = Await api.Login(email, password, hardwareId, False)

            ' The conflict is found by a substring search in the raw response JSON, and only after
            ' the first attempt has failed.
            If Not success AndAlso Not String.IsNullOrEmpty(api.LastResponseJson) AndAlso api.LastResponseJson.Contains("session_active") Then
                Dim dialog As New TaskDialog("Session Conflict")
                dialog.MainInstruction = "You are already logged in on another device."
                dialog.MainContent = "Do you want to log out the other device and continue here?" & vbCrLf & "Clicking 'Yes' will immediately end the other session."
                dialog.CommonButtons = TaskDialogCommonButtons.Yes Or TaskDialogCommonButtons.Cancel
                Dim result As TaskDialogResult = dialog.Show()

                If result = TaskDialogResult.Yes Then
                    TxtStatus.Text = "Forcing logout on other device..."
                    ' The forced retry's result replaces success and goes through the same role
                    ' and success checks below.
                    success = Await api.Login(email, password, hardwareId, True)
                Else
                    TxtStatus.Text = "Login cancelled."
                    SetBusy(False, "SECURE LOGIN")
                    Return
                End If
            End If

            If success Then
                ' UserRole may be Nothing, so it becomes an empty string before lowercasing. For
                ' example, "Manager" becomes "manager" and is refused even though the server
                ' accepted the login, while an empty role passes.
                Dim role As String = If(api.UserRole, "").ToLower()
                If role = "management" OrElse role = "manager" OrElse role = "client" Then
                    TxtStatus.Text = "Access denied for your role."
                    Logger.LogError("AUTH-001", $"Role-restricted login attempt: role='{role}', email='{email}'", "")
                    TaskDialog.Show("Access Denied", "Managers and Clients must use the web dashboard at portal.example." & vbCrLf & "The desktop plugin is for Engineers, Technicians, and Admins only.")
                    SetBusy(False, "SECURE LOGIN")
                    Return
                End If

                ' When there is no PlanConfig, the text "{}" is passed so AuthManager still
                ' receives a JSON object.
                Dim planJson As String = If(api.PlanConfig IsNot Nothing, api.PlanConfig.ToString(), "{}")
                AuthManager.Login(email, api.AuthToken, api.UserId, api.UserRole, api.UserName, ChkRemember.IsChecked.Value, api.UserPlan, api.UserStatus, api.UserExpiry, password, planJson, api.UserStartDate)
                Logger.Log($"Login successful: user_id={api.UserId}, role={api.UserRole}, plan={api.UserPlan}")
                DialogResult = True
                Close()
            Else
                Logger.LogError("AUTH-001", $"Login failed for email='{email}'. Response: {api.LastResponseJson}", "")
                TxtStatus.Text = "Login failed. Check your credentials or connectivity."
                SetBusy(False, "SECURE LOGIN")
            End If
        Catch ex As Exception
            ' Exceptions from either Login call or from AuthManager land here, and the buttons are
            ' unlocked for another try.
            Logger.LogError("AUTH-001", "Login execution failed (network/server error): " & ex.Message, ex.StackTrace)
            TxtStatus.Text = "Connection error. Please check your internet connection."
            SetBusy(False, "SECURE LOGIN")
        End Try
    End Sub

    Private Sub BtnRegister_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' If the browser cannot be opened, the catch puts the registration address into the
            ' status line instead.
            Process.Start(RegisterUrl)
        Catch ex As Exception
            Logger.LogError("AUTH-002", "Browser launch for registration failed: " & ex.Message, ex.StackTrace)
            TxtStatus.Text = "Could not open browser. Please visit: https://portal.example/register"
        End Try
    End Sub

    Private Sub LnkLegal_Click(sender As Object, e As RoutedEventArgs)
        Try
            Process.Start(LegalUrl)
        Catch ex As Exception
            ' Non-critical — legal page unavailable.
            Logger.Log("Legal page browser launch failed: " & ex.Message)
        End Try
    End Sub

    Private Sub SetBusy(busy As Boolean, buttonText As String)
        BtnLogin.Content = buttonText
        BtnLogin.IsEnabled = Not busy
        BtnRegister.IsEnabled = Not busy
    End Sub

End Class
