' STAND-IN: starts the ShareFile API stand-in (ShareFileServer) on its own.
' Usage: mono ShareFileStandIn.exe PORT [ACCOUNT.json]
Module Program

    Sub Main(ByVal args As String())
        Dim sAccountFile As String = If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "account.json"))
        Dim oServer As New ShareFileServer(IO.File.ReadAllText(sAccountFile))
        oServer.Start(CInt(args(0)))
        Console.WriteLine("ShareFile stand-in listening on 127.0.0.1:" & oServer.Port & " (account " & sAccountFile & ")")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
