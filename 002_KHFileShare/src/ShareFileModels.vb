''' <summary>
''' Reads the service's JSON into one of the classes below. The dotted "odata.metadata" and
''' "odata.type" keys are renamed first, as ShareFileClass does.
''' </summary>
Friend Module ShareFileJSON
    ''' <summary>
    ''' Replace works on the whole text, so these strings are rewritten wherever they occur, values
    ''' included. The renamed keys can then match property names, which cannot contain a dot.
    ''' MaxJsonLength is raised so that long replies are not rejected by the serializer's default
    ''' size limit.
    ''' </summary>
    Friend Function FromJSON(Of T)(ByVal sJSON As String) As T
        Dim oSerializer As New JavaScriptSerializer()
        oSerializer.MaxJsonLength = Integer.MaxValue
        sJSON = sJSON.Replace("odata.metadata", "MetaData")
        sJSON = sJSON.Replace("odata.type", "DataType")
        Return oSerializer.Deserialize(Of T)(sJSON)
    End Function
End Module

''' <summary>
''' The reply to an OAuth password grant. The token counts as expired once expires_in seconds
''' have passed since the reply was read.
''' </summary>
Friend Class cShareFileAuthorisation
    ''' <summary>
    ''' Set when the deserializer builds the object, so expiry counts from reading the reply.
    ''' Example: expires_in 28800 read at 09:00 makes Expired true from 17:00 onward. A reply
    ''' without expires_in leaves it at 0, so the token counts as expired at once.
    ''' </summary>
    Private mdReceived As Date = Date.Now
    Public Property access_token As String
    Public Property expires_in As Integer

    Public ReadOnly Property Expired() As Boolean
        Get
            Return Date.Now >= mdReceived.AddSeconds(expires_in)
        End Get
    End Property

    Public Shared Function NewAuthorisation(ByVal sJSON As String) As cShareFileAuthorisation
        Return FromJSON(Of cShareFileAuthorisation)(sJSON)
    End Function
End Class

''' <summary>
''' A folder item. Its searches run on the connection that fetched it (MyShare).
''' </summary>
Public Class cShareFileFolder
    Implements iKHShareFolder

    ''' <summary>
    ''' Id and Name come from the JSON. MyShare is Friend, so the serializer leaves it Nothing, and
    ''' the caller must set it before KHRecentFiles is used.
    ''' </summary>
    Public Property Id As String
    Public Property Name As String
    Friend Property MyShare As ShareFileClass

    Public Shared Function NewFolder(ByVal sJSON As String) As cShareFileFolder
        Return FromJSON(Of cShareFileFolder)(sJSON)
    End Function

    ''' <summary>
    ''' The search goes to the owning connection, scoped to this folder's Id.
    ''' </summary>
    Public Function KHRecentFiles(ByVal dChangedAfter As Date) As iKHSearchResults Implements iKHShareFolder.KHRecentFiles
        Return MyShare.RecentlyChangedFiles(Id, dChangedAfter)
    End Function
End Class

''' <summary>
''' A file item.
''' </summary>
Public Class cShareFileChild
    Implements iKHShareFile

    Public Property Id As String
    Public Property Name As String
    Public Property StreamID As String
    Public Property Parent As cShareFileParent

    ''' <summary>
    ''' An item whose JSON has no Parent gives an empty string rather than Nothing.
    ''' </summary>
    Public ReadOnly Property KHParentId() As String Implements iKHShareFile.KHParentId
        Get
            If Parent Is Nothing Then Return String.Empty
            Return Parent.Id
        End Get
    End Property

    Public Shared Function NewChild(ByVal sJSON As String) As cShareFileChild
        Return FromJSON(Of cShareFileChild)(sJSON)
    End Function
End Class

''' <summary>
''' Used both for the Parent of an item in replies and for the Parent sent in a non-mail share
''' request.
''' </summary>
Public Class cShareFileParent
    Public Property Id As String
End Class

''' <summary>
''' The reply to Items/AdvancedSearch.
''' </summary>
Friend Class cShareFileQueryResult
    Implements iKHSearchResults

    ''' <summary>
    ''' Initialised so that a reply without Results yields an empty list, not Nothing.
    ''' </summary>
    Public Property Results As New List(Of cShareFileSearchResult)

    Public ReadOnly Property KHResults() As IEnumerable(Of iKHSearchResult) Implements iKHSearchResults.KHResults
        Get
            ' The list is returned as it stands; IEnumerable's covariance lets List(Of
            ' cShareFileSearchResult) serve as IEnumerable(Of iKHSearchResult).
            Return Results
        End Get
    End Property
End Class

''' <summary>
''' One hit of a search: the file it names is built from the hit's own ids and name.
''' </summary>
Friend Class cShareFileSearchResult
    Implements iKHSearchResult

    Public Property ItemID As String
    Public Property ParentID As String
    Public Property FileName As String

    ''' <summary>
    ''' Each read builds a new object, so two reads return different instances. StreamID stays
    ''' Nothing because a hit carries none.
    ''' </summary>
    Public ReadOnly Property KHFile() As iKHShareFile Implements iKHSearchResult.KHFile
        Get
            Dim oFile As New cShareFileChild
            oFile.Id = ItemID
            oFile.Name = FileName
            oFile.Parent = New cShareFileParent
            oFile.Parent.Id = ParentID
            Return oFile
        End Get
    End Property
End Class

Friend Class cShareFileSearchForRecentFiles
    Public Property Query As cShareFileQueryForRecentFiles
End Class

Friend Class cShareFileQueryForRecentFiles
    Public Property ItemTypes As New List(Of String)
    Public Property ParentID As New List(Of String)
    Public Property SearchQuery As String
    Public Property CreateStartDate As String
End Class

Friend Class cShareFileAddFolder
    Public Property Name As String
    Public Property Description As String
End Class

Friend Class cShareFileCreateUser
    Public Property Email As String
    Public Property FirstName As String
    Public Property LastName As String
End Class

''' <summary>
''' The list properties start empty, so serialising an object with nothing added sends [] rather
''' than null.
''' </summary>
Friend Class cShareFileAPIMailItemFreeShare
    Public Property ExpirationDate As String
    Public Property RequireLogin As Boolean
    Public Property Items As New List(Of cShareFileItem)
    Public Property Recipients As New List(Of cShareFileRecipient)
End Class

Friend Class cShareFileItem
    Public Property Id As String
End Class

Friend Class cShareFileRecipient
    Public Property User As cShareFileUser
End Class

Friend Class cShareFileUser
    Public Property Id As String
End Class

''' <summary>
''' The lowercase name matches the "value" key that wraps OData lists.
''' </summary>
Friend Class cShareFileEmployeeList
    Public Property value As List(Of cShareFileEmployee)
End Class

Friend Class cShareFileEmployee
    Public Property Id As String
    Public Property IsConfirmed As Boolean
    Public Property IsDisabled As Boolean
End Class

Friend Class cShareFileAccessShare
    Public Property NotifyMessage As String
    Public Property AccessControlParams As New List(Of cShareFileAccessControlParameter)
End Class

Friend Class cShareFileAccessControlParameter
    Public Property AccessControl As New cShareFileAccessControl
End Class

Friend Class cShareFileAccessControl
    Public Property Principal As cShareFileSendShareRecipientUserUser
End Class

Friend Class cShareFileSendShareRecipientUserUser
    Public Property Id As String
End Class

''' <summary>
''' There is no parameterless constructor, so this can be serialised into a request body, but
''' JavaScriptSerializer could not build it from a reply.
''' </summary>
Friend Class cShareFileRename
    Public Property Name As String

    Public Sub New(ByVal sName As String)
        Name = sName
    End Sub
End Class

Friend Class cShareFileFolderLink
    Public Property Uri As String
End Class

''' <summary>
''' The share that ShareRequest creates.
''' </summary>
Public Class cShareFileRequest
    Public Property Id As String
    Public Property Uri As String
End Class

Friend Class cShareFileAPIMailRequest
    Public Property FolderId As String
    Public Property Emails As List(Of String)
    Public Property Subject As String
    Public Property Body As String
    Public Property CCSender As Boolean
    Public Property NotifyOnUpload As Boolean
    Public Property RequireLogin As Boolean
    Public Property RequireUserInfo As Boolean
    Public Property ExpirationDays As Integer
End Class

Friend Class cShareFileAPINonMailRequest
    Public Property ShareType As String
    Public Property Title As String
    Public Property Recipients As List(Of cShareFileRecipient)
    Public Property Parent As cShareFileParent
    Public Property ExpirationDate As String
    Public Property RequireLogin As Boolean
    Public Property RequireUserInfo As Boolean
    Public Property TrackUntilDate As String
    Public Property SendFrequency As Integer
    Public Property SendInterval As Integer
End Class

''' <summary>
''' cShareFileUploader fills these fields by hand from the upload reply rather than through
''' FromJSON.
''' </summary>
Friend Class cShareFileUploadResult
    Public Property UploadError As Boolean
    Public Property UploadedFiles As New List(Of cShareFileUploadedFile)
End Class

''' <summary>
''' Lowercase to match the "id" key of each entry in the upload reply.
''' </summary>
Friend Class cShareFileUploadedFile
    Public Property id As String
End Class
