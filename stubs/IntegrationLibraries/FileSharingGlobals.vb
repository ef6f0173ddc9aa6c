' STAND-IN for the larger program's file-sharing globals (KHIConnectionIntegration).
' CheckFileSharingLogons joins the program to KHFileShare and does the real work;
' SynchronizeFolderShares stands in for the larger program's document synchronisation, which
' can't be had here, and only writes one line naming the matter and the client.

Namespace KHIConnectionIntegration

    Public Class FileSharingGlobals

        ''' <summary>
        ''' For each server with that document folder, makes sure that FileShareHandler.FileShares
        ''' holds a FileShare under the server's name, made from its row, and that it is logged on.
        ''' </summary>
        Public Shared Sub CheckFileSharingLogons(ByVal nDocFolderID As Integer)
            Dim ds As DataSet = DBCode.FillDataSetFromSQLStatement("SELECT * FROM [dbo].[FileSharingServers] WHERE [ServerDocFolderID] = @p0", nDocFolderID)
            For Each dtr As DataRow In ds.Tables(0).Rows
                Dim oServer As FileShareRootFolder = FileShareRootFolder.FromRow(dtr)
                Dim oFileShare As FileShare = Nothing
                If Not FileShareHandler.FileShares.TryGetValue(oServer.ServerName, oFileShare) Then
                    oFileShare = New FileShare(oServer.Hostname, oServer.Username, oServer.Password, oServer.ClientID, oServer.ClientSecret)
                    oFileShare.FileShareConnection.ProxyType = oServer.ProxyType
                    oFileShare.FileShareConnection.ProxyServer = oServer.ProxyServer
                    oFileShare.FileShareConnection.ProxyPort = oServer.ProxyPort
                    FileShareHandler.FileShares(oServer.ServerName) = oFileShare
                End If
                oFileShare.FileShareConnection.Login()
            Next
        End Sub

        Public Shared Sub SynchronizeFolderShares(ByVal sMatter As String, ByVal sDescription As String, ByVal sClient As String, ByVal sClientName As String)
            Console.WriteLine("SynchronizeFolderShares: matter " & sMatter & " (" & sDescription & ") of client " & sClient & " (" & sClientName & ")")
        End Sub

    End Class

End Namespace
