''' <summary>
''' The file shares of this process, each registered under its server's name.
''' </summary>
Public Class FileShareHandler

    Public Shared FileShares As New Dictionary(Of String, FileShare)

    ''' <summary>
    ''' Applies the share's proxy settings to a request. With no proxy the request goes direct.
    ''' </summary>
    Public Shared Sub SetProxy(ByVal oRequest As Net.WebRequest, ByVal oShare As iKHShare)
        If oShare.ProxyType = KHFileShareInterfaces.ProxyTypes.Http Then
            oRequest.Proxy = New Net.WebProxy(oShare.ProxyServer, oShare.ProxyPort)
        Else
            oRequest.Proxy = Nothing
        End If
    End Sub

End Class

''' <summary>
''' One file-sharing server: its connection is made from the ShareFile host and credentials.
''' </summary>
Public Class FileShare

    Public Property FileShareConnection As iKHShare

    Public Sub New(ByVal sHostname As String, ByVal sUsername As String, ByVal sPassword As String, ByVal sClientID As String, ByVal sClientSecret As String)
        Dim oShare As New ShareFileClass
        oShare.Hostname = sHostname
        oShare.Username = sUsername
        oShare.Password = sPassword
        oShare.ClientID = sClientID
        oShare.ClientSecret = sClientSecret
        FileShareConnection = oShare
    End Sub

End Class

''' <summary>
''' The last ShareFile connection made; ShareFileClass's constructor sets it.
''' </summary>
Friend Class KHCitrixShareFileConnection
    Public Shared KHShare As ShareFileClass
End Class

Public Class FileShareRecipient
    Public Property Email As String
    Public Property FirstName As String
    Public Property LastName As String
End Class
