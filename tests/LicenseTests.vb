Imports RenraLia

''' <summary>
''' Checks that LicenseManager.CheckLicense sets AppState to the pro tier for an active monthly
''' session and to the free limits otherwise.
''' </summary>
Public Class LicenseTests
    Private Shared Sub Check()
        LicenseManager.CheckLicense(New Autodesk.Revit.ApplicationServices.Application())
    End Sub

    <Fact>
    Public Sub ActiveMonthlyUserGetsThePro()
        SignIn("pro@test.example")
        Check()
        Assert.True(AppState.IsPro)
        Assert.Equal(Integer.MaxValue, AppState.ClashLimit)
        Assert.Equal("advanced", AppState.AnalyticsLevel)
    End Sub

    <Theory>
    <InlineData("off@test.example")>
    <InlineData("odd@test.example")>
    <InlineData(Nothing)>
    Public Sub InactiveUnknownPlanOrNoSessionGetTheFree(email As String)
        AuthManager.Logout()
        If email IsNot Nothing Then SignIn(email)
        ' Logout first leaves the Nothing case without a session. IsPro is forced True, so the
        ' result shows CheckLicense resets it for the suspended account, the lifetime plan and no
        ' session alike.
        AppState.IsPro = True
        Check()
        Assert.False(AppState.IsPro)
        Assert.Equal(10, AppState.ClashLimit)
        Assert.Equal(5, AppState.ExportsRemaining)
    End Sub
End Class
