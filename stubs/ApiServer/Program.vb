' Starts the API server stand-in: ApiServer.exe PORT ACCOUNTS_FILE
Public Module Program
    Public Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: ApiServer.exe PORT ACCOUNTS_FILE")
            Environment.Exit(2)
        End If
        Dim server As New Server(Integer.Parse(args(0)), args(1))
        server.Start()
        Console.WriteLine($"API stand-in listening on http://127.0.0.1:{server.Port}/api/ ; set RENRALIA_API to that address.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
