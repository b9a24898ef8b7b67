' Shared helpers for the tests: one API stand-in for the run, accounts, and a clean profile.
Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Support
    Private _server As ApiServer.Server

    ''' <summary>The API stand-in on a free loopback port, with RENRALIA_API pointed at it.</summary>
    Public Function Api() As ApiServer.Server
        If _server Is Nothing Then
            Dim port = FreePort()
            Dim accounts = Path.GetTempFileName()
            File.WriteAllLines(accounts, {
                "free@test.example,pw,Free User,admin",
                "pro@test.example,pw,Pro User,admin,monthly",
                "off@test.example,pw,Off User,admin,monthly,suspended",
                "odd@test.example,pw,Odd User,admin,lifetime"})
            _server = New ApiServer.Server(port, accounts)
            _server.Start()
            Environment.SetEnvironmentVariable("RENRALIA_API", $"http://127.0.0.1:{port}/api/")
        End If
        Return _server
    End Function

    Public Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>The folder ApplicationData points at, which the run's HOME makes a temporary one.</summary>
    Public ReadOnly Property AppData As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RenraLia")

    ''' <summary>Signs in through ApiClient and AuthManager as the login window does.</summary>
    Public Function SignIn(email As String) As RenraLia.ApiClient
        Api()
        Dim client As New RenraLia.ApiClient()
        Assert.True(client.Login(email, "pw", RenraLia.AuthManager.GetHardwareID(), True).Result)
        RenraLia.AuthManager.Login(email, client.AuthToken, client.UserId, client.UserRole, client.UserName, True, client.UserPlan, client.UserStatus, client.UserExpiry, "pw", client.PlanConfig.ToString(), client.UserStartDate)
        Return client
    End Function

    ''' <summary>Waits for a background send to reach the stand-in.</summary>
    Public Function WaitFor(action As String, Optional count As Integer = 1) As List(Of Newtonsoft.Json.Linq.JObject)
        For i = 1 To 100
            Dim got = Api().Received.Where(Function(r) r.Item1 = action).Select(Function(r) r.Item2).ToList()
            If got.Count >= count Then Return got
            Threading.Thread.Sleep(50)
        Next
        Return Api().Received.Where(Function(r) r.Item1 = action).Select(Function(r) r.Item2).ToList()
    End Function
End Module
