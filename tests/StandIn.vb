' Test helper: one ShareFile API stand-in for the whole run, on a free port of this machine,
' and connections to it made as a caller makes them.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module StandIn

    Public Const Username As String = "sync@practice.example"
    Public Const Password As String = "standin-password"

    ''' <summary>
    ''' Created on first use of Server and kept for the whole run. The assembly attribute runs tests
    ''' one at a time, so one instance serves all of them.
    ''' </summary>
    Private moServer As ShareFileServer

    Public ReadOnly Property Server() As ShareFileServer
        Get
            If moServer Is Nothing Then
                ' The settings hold the credentials above, client id "tests" and secret "secret"
                ' as Connect passes them, and 3600-second tokens. They also hold three employees,
                ' of whom only em1 is both confirmed and enabled.
                moServer = New ShareFileServer("{""Username"": """ & Username & """, ""Password"": """ & Password & """, ""ClientId"": ""tests"", ""ClientSecret"": ""secret"", ""TokenSeconds"": 3600, ""Employees"": [" &
                    "{""Id"": ""em1"", ""IsConfirmed"": true, ""IsDisabled"": false}, {""Id"": ""em2"", ""IsConfirmed"": true, ""IsDisabled"": true}, {""Id"": ""em3"", ""IsConfirmed"": false, ""IsDisabled"": false}]}")
                ' Start(0) leaves the choice of a free port to the system, and Connect reads it
                ' back from Port.
                moServer.Start(0)
            End If
            Return moServer
        End Get
    End Property

    ''' <summary>
    ''' A FileShare for the server sName, registered in FileShareHandler.FileShares, with its
    ''' proxy at nPort (the stand-in's by default); its connection as a caller gets it.
    ''' </summary>
    Public Function Connect(ByVal sName As String, Optional ByVal sPassword As String = Password, Optional ByVal nPort As Integer = 0) As iKHShare
        ' Only the password varies between connections, so tests can make logins fail.
        Dim oShare As New FileShare("practice", Username, sPassword, "tests", "secret")
        ' Every request goes through an HTTP proxy at the loopback address, on the server's own
        ' port unless nPort is given.
        oShare.FileShareConnection.ProxyType = KHFileShareInterfaces.ProxyTypes.Http
        oShare.FileShareConnection.ProxyServer = "127.0.0.1"
        oShare.FileShareConnection.ProxyPort = If(nPort = 0, Server.Port, nPort)
        ' Assigning by name replaces any earlier connection under that name, so each call starts
        ' from a new one.
        FileShareHandler.FileShares(sName) = oShare
        Return FileShareHandler.FileShares(sName).FileShareConnection
    End Function

    Public Function LoggedOn() As iKHShare
        Dim oShare As iKHShare = Connect("server")
        Assert.True(oShare.Login())
        Return oShare
    End Function

    Public Function ClosedPort() As Integer
        ' Binding port 0 makes the system pick a free port, and stopping the listener leaves
        ' nothing listening there.
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        Dim nPort As Integer = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
        oListener.Stop()
        Return nPort
    End Function

    ''' <summary>
    ''' A port for one tunnel to the stand-in, cut off after the first nBytes of its reply.
    ''' </summary>
    Public Function CutOffPort(ByVal nBytes As Integer) As Integer
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        ' Serves one client only: the listener stops after the first accept. Requests go to the
        ' server unchanged on another pool thread, while this thread relays the reply.
        Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Using oClient As Net.Sockets.TcpClient = oListener.AcceptTcpClient(), oServer As New Net.Sockets.TcpClient("127.0.0.1", Server.Port)
                    oListener.Stop()
                    Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                               Try
                                                                   oClient.GetStream.CopyTo(oServer.GetStream)
                                                               Catch
                                                               End Try
                                                           End Sub)
                    Dim oBuffer(nBytes - 1) As Byte
                    Dim nRead, n As Integer
                    ' Leaving Using closes both sockets, which is what cuts the client off; errors
                    ' from the closed streams are swallowed.
                    Try
                        ' Each read asks only for the room left in the nBytes buffer. For 65,536
                        ' bytes, reads of 40,000 and then 25,536 fill it and end the loop, as does
                        ' the server closing first.
                        Do
                            n = oServer.GetStream.Read(oBuffer, nRead, nBytes - nRead)
                            oClient.GetStream.Write(oBuffer, nRead, n)
                            nRead += n
                        Loop Until n = 0 OrElse nRead = nBytes
                    Catch
                    End Try
                End Using
            End Sub)
        ' The port is returned at once. The listener is already started, so the caller's
        ' connection waits to be accepted.
        Return CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
    End Function

    Public Function TempFile(ByVal sName As String, ByVal sText As String) As String
        ' A GUID-named folder per call keeps equal names from colliding, and an empty sText leaves
        ' an empty file.
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(sFolder)
        Dim sPath As String = IO.Path.Combine(sFolder, sName)
        IO.File.WriteAllText(sPath, sText)
        Return sPath
    End Function

End Module
