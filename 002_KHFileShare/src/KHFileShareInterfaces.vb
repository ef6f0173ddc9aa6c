''' <summary>
''' A connection to a file-sharing service as callers use it. ShareFileClass is Friend, so its
''' public methods are reached through this interface.
''' </summary>
Public Interface iKHShare

    Event GetAuthorisationKey(ByRef sKey As String)
    ''' <summary>
    ''' Raised before a large file is sent. A handler that clears bContinue stops the upload.
    ''' </summary>
    Event LargeFileUpload(ByVal sFile As String, ByRef bContinue As Boolean)

    Property Domain As String
    Property ProxyPort As Integer
    Property ProxyServer As String
    Property ProxyType As KHFileShareInterfaces.ProxyTypes

    Function Login() As Boolean
    Sub Logout()
    ReadOnly Property Expired() As Boolean
    Function GetFolder(ByVal sId As String) As iKHShareFolder
    Function SharingRootFolder() As iKHShareFolder
    Function GetFile(ByVal sId As String) As iKHShareFile
    Function CreateFolder(ByVal sParentID As String, ByVal sName As String, ByVal sDescription As String) As iKHShareFolder
    Function UploadFile(ByVal sFolderID As String, ByVal sLocalPath As String, ByVal sTitle As String, ByVal sDescription As String) As List(Of iKHShareFile)
    Function DownloadFile(ByVal sId As String, ByVal sToFolder As String, ByVal sFileName As String, ByRef sDownloadedTo As String) As Boolean
    Function RenameFile(ByVal oFile As cShareFileChild, ByVal sNewName As String) As cShareFileChild
    Function DeleteFile(ByVal sId As String) As Boolean
    Function DoShare(ByVal sParentID As String, ByVal sFolderName As String) As Object
    Function ShareCreateLink(ByVal sParentID As String, ByVal oRecipients As List(Of FileShareRecipient)) As String
    Function ShareRequest(ByVal bEmailThroughAPI As Boolean, ByVal sFolderID As String, ByVal sSubject As String, ByVal sBody As String, ByVal sUsers As List(Of String)) As cShareFileRequest
    Function KHFolderAccessURL(ByVal folderid As String) As String
    Function KHFolderPermissionsURL(ByVal folderid As String) As String

End Interface

Public Interface iKHShareFolder
    Function KHRecentFiles(ByVal dChangedAfter As Date) As iKHSearchResults
End Interface

Public Interface iKHShareFile
    ReadOnly Property KHParentId() As String
End Interface

Public Interface iKHSearchResults
    ReadOnly Property KHResults() As IEnumerable(Of iKHSearchResult)
End Interface

Public Interface iKHSearchResult
    ReadOnly Property KHFile() As iKHShareFile
End Interface

Public Class KHFileShareInterfaces

    ''' <summary>
    ''' The kinds of proxy that FileShareHandler.SetProxy applies to a request.
    ''' </summary>
    Public Enum ProxyTypes
        None = 0
        Http = 1
    End Enum

End Class
