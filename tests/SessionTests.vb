Imports System.Security.Cryptography
Imports RenraLia

''' <summary>
''' Checks AuthManager's saved session in auth_v2.bin under AppData. It covers what is written, when
''' a read deletes the file, and migration of the older JSON file. It also checks how
''' SubscriptionManager maps plan names and counts days.
''' </summary>
Public Class SessionTests
    Private Shared ReadOnly BinFile As String = Path.Combine(AppData, "auth_v2.bin")

    <Fact>
    Public Sub ASignedInSessionIsReadBackFromItsProtectedFile()
        SignIn("pro@test.example")
        ' The email must not appear as plain text in the saved file.
        Assert.DoesNotContain("pro@test.example", File.ReadAllText(BinFile))
        Assert.True(AuthManager.IsAuthenticated())
        Assert.Equal("pro@test.example", AuthManager.CurrentUser.Email)

        AuthManager.Logout()
        Assert.False(File.Exists(BinFile))
        Assert.False(AuthManager.IsAuthenticated())

        ' Signed in without "remember me", the session keeps no password to sign in again with.
        AuthManager.Login("pro@test.example", "token", 2, "admin", "Pro", False, password:="pw")
        Assert.False(AuthManager.TryAutoLogin().Result)
    End Sub

    <Theory>
    <InlineData(7, -1)>
    <InlineData(0, 12)>
    Public Sub AnExpiredSessionOrNoUserIdIsNotAuthenticatedAndIsDeleted(userId As Integer, hoursLeft As Integer)
        AuthManager.Login("pro@test.example", "token", userId, "admin", "Pro", False, apiExpiry:=Date.Now.AddHours(hoursLeft))
        Assert.True(File.Exists(BinFile))
        Assert.False(AuthManager.IsAuthenticated())
        Assert.False(File.Exists(BinFile))
    End Sub

    <Fact>
    Public Sub ALegacyJsonSessionIsMigratedToTheProtectedFile()
        AuthManager.Logout()
        Dim legacy = Path.Combine(AppData, "auth_v2.json")
        ' The legacy password is protected for the current user with this entropy string, then
        ' Base64-encoded. After migration, CurrentUser holds it as the plain password.
        Dim oldPassword = Convert.ToBase64String(ProtectedData.Protect(Text.Encoding.UTF8.GetBytes("pw"), Text.Encoding.UTF8.GetBytes("RenraLia_Secure_Entropy_2024"), DataProtectionScope.CurrentUser))
        Directory.CreateDirectory(AppData)
        File.WriteAllText(legacy, Newtonsoft.Json.JsonConvert.SerializeObject(New AuthManager.UserSession With {
            .Email = "old@test.example", .UserId = 5, .IsLoggedIn = True, .Expiry = Date.Now.AddDays(1), .EncryptedPassword = oldPassword}))

        Assert.True(AuthManager.IsAuthenticated())
        Assert.Equal("pw", AuthManager.CurrentUser.EncryptedPassword)
        ' The read migrates the session: the JSON file is removed and the binary file is written.
        Assert.False(File.Exists(legacy))
        Assert.True(File.Exists(BinFile))
    End Sub

    <Theory>
    <InlineData("MONTHLY", SubscriptionManager.PlanType.Monthly)>
    <InlineData("Yearly", SubscriptionManager.PlanType.Yearly)>
    <InlineData("lifetime", SubscriptionManager.PlanType.Free)>
    Public Sub PlanNamesMapWhateverTheirCase(plan As String, expected As SubscriptionManager.PlanType)
        AuthManager.Login("pro@test.example", "token", 2, "admin", "Pro", False, plan)
        Assert.Equal(expected, SubscriptionManager.CurrentPlan)
    End Sub

    <Fact>
    Public Sub SetPlanPersistsAndDaysRoundUpButNeverGoNegative()
        AuthManager.Login("pro@test.example", "token", 2, "admin", "Pro", False, "free", apiExpiry:=Date.Now.AddHours(36))
        SubscriptionManager.SetPlan(SubscriptionManager.PlanType.Yearly)
        Assert.True(AuthManager.IsAuthenticated())
        Assert.Equal("yearly", AuthManager.CurrentUser.CurrentPlan)
        ' 36 hours is 1.5 days, which rounds up to 2. An expiry 5 hours past gives 0 rather than a
        ' negative count.
        Assert.Equal(2, SubscriptionManager.DaysRemaining)

        AuthManager.Login("pro@test.example", "token", 2, "admin", "Pro", False, apiExpiry:=Date.Now.AddHours(-5))
        Assert.Equal(0, SubscriptionManager.DaysRemaining)
    End Sub
End Class
