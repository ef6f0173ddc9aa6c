' STAND-IN for the larger program's file-share server record (KHIManageIntegration), read here
' from the FileSharingServers table of KHFSSync.sql.

Namespace KHIManageIntegration

    Public Class FileShareRootFolder

        Public Property ServerID As Integer
        Public Property ServerName As String
        Public Property ServerDocFolderID As Integer
        Public Property Hostname As String
        Public Property Username As String
        Public Property Password As String
        Public Property ClientID As String
        Public Property ClientSecret As String
        Public Property ProxyType As Integer
        Public Property ProxyServer As String
        Public Property ProxyPort As Integer

        ''' <summary>
        ''' The FileSharingServers row with that id, or Nothing.
        ''' </summary>
        Public Shared Function GetFileShareServer(ByVal nServerID As Integer) As FileShareRootFolder
            Dim ds As DataSet = DBCode.FillDataSetFromSQLStatement("SELECT * FROM [dbo].[FileSharingServers] WHERE [id] = @p0", nServerID)
            If ds.Tables(0).Rows.Count = 0 Then Return Nothing
            Return FromRow(ds.Tables(0).Rows(0))
        End Function

        Friend Shared Function FromRow(ByVal dtr As DataRow) As FileShareRootFolder
            Dim oServer As New FileShareRootFolder
            oServer.ServerID = dtr("id")
            oServer.ServerName = dtr("ServerName")
            oServer.ServerDocFolderID = dtr("ServerDocFolderID")
            oServer.Hostname = dtr("Hostname")
            oServer.Username = dtr("Username")
            oServer.Password = dtr("Password")
            oServer.ClientID = dtr("ClientID")
            oServer.ClientSecret = dtr("ClientSecret")
            oServer.ProxyType = dtr("ProxyType")
            If Not IsDBNull(dtr("ProxyServer")) Then oServer.ProxyServer = dtr("ProxyServer")
            If Not IsDBNull(dtr("ProxyPort")) Then oServer.ProxyPort = dtr("ProxyPort")
            Return oServer
        End Function

    End Class

End Namespace
