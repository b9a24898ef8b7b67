Imports Autodesk.Revit.ApplicationServices

''' <summary>
''' Every path ends in either the free or the pro settings on AppState.
''' </summary>
Public Class LicenseManager
    ''' <summary>
    ''' Checks License Status against the Boundary Layer (AuthManager).
    ''' Updates AppState for global availability.
    ''' </summary>
    Public Shared Sub CheckLicense(app As Application)
        ' 1. If not logged in, lock to Free
        If Not AuthManager.IsAuthenticated() Then
            SetFreeLicense()
            Return
        End If

        Dim session = AuthManager.CurrentUser

        ' 2. Check User Status
        If session.UserStatus IsNot Nothing AndAlso session.UserStatus.ToLower() <> "active" Then
            ' A missing status skips this check. Status matching ignores case.
            SetFreeLicense()
            Return
        End If

        ' 3. Plan Verification
        Select Case session.CurrentPlan.ToLower()
            ' Any other plan text falls back to free.
            Case "monthly", "yearly", "pro"
                SetProLicense()
            Case Else
                SetFreeLicense()
        End Select
    End Sub

    ''' <summary>
    ''' Sets limitations for Free Plan.
    ''' </summary>
    Private Shared Sub SetFreeLicense()
        AppState.IsPro = False
        AppState.ClashLimit = 10
        AppState.ExportsRemaining = 5
        AppState.AnalyticsLevel = "basic"
    End Sub

    ''' <summary>
    ''' Sets limitations for Pro Plan (Active).
    ''' </summary>
    Private Shared Sub SetProLicense()
        AppState.IsPro = True
        ' Integer.MaxValue stands for no limit.
        AppState.ClashLimit = Integer.MaxValue
        AppState.ExportsRemaining = Integer.MaxValue
        AppState.AnalyticsLevel = "advanced"
    End Sub
End Class
