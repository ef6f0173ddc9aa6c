' Talks to the ShareFile REST API over HttpWebRequest for the iKHShare interface: it logs in with
' a password grant, then fetches, searches, uploads, downloads, renames and deletes items, creates
' folders, users and share links, and grants employee access. Hostname must be set first, because
' its setter is the only place the root and token URLs get their host. Login must succeed next,
' because every other request carries the bearer header built from the token it stores in moAuth.
' Each request method follows one pattern: build the address in a StringBuilder, optionally
' serialize a JSON body with JavaScriptSerializer, read the whole reply into a string, release the
' reader and response, then parse the string. Exceptions are swallowed almost everywhere, so
' failure shows up as Nothing, String.Empty or False rather than as a thrown error, except where
' parsing or file access sits outside a Try.
Imports System.Web
Imports System.Web.Script.Serialization

''' <summary>
''' One instance is one connection. The host-specific URLs, the credentials, the token in moAuth and
''' the cached employee list all live in fields shared by every method, so a Logout, a new Login or
''' a Hostname change takes effect for every later call. Methods that call each other, such as
''' ShareCreateLink calling ShareCreateUser, UploadFile calling GetFile and DoShare calling
''' Employees, all reuse this same state and the same bearer token.
''' </summary>
Friend Class ShareFileClass
    Implements iKHShare

#Region "Members"

    ''' <summary>
    ''' The Rest APi Root URL
    ''' </summary>
    ''' <remarks></remarks>
    Private msRootURL As String = "https://{0}.sf-api.com/sf/v3"

    ''' <summary>
    ''' Built from the same kind of {0} template as msRootURL, and Login posts its form to this
    ''' address. Until Hostname is assigned, both this field and msRootURL still hold the literal
    ''' placeholder instead of a host.
    ''' </summary>
    Private msAuthorisationURL As String = "https://{0}.sf-api.com/oauth/token"

    ''' <summary>
    ''' Only the Hostname getter returns this value; requests use the two URLs that the setter
    ''' derives from it, not this field.
    ''' </summary>
    Private msHostname As String = String.Empty
    ''' <summary>
    ''' Username and password go, URL-encoded, into the password-grant form that Login posts.
    ''' Changing them does not drop a token already held, because Login returns early while moAuth
    ''' is unexpired; call Logout first to force a login with the new values.
    ''' </summary>
    Private msUsername As String = String.Empty
    Private msPassword As String = String.Empty

    ''' <summary>
    ''' Client ID and secret are read only by Login, where they become the client_id and
    ''' client_secret form fields next to the user's credentials.
    ''' </summary>
    Private msSharefileClientID As String = String.Empty
    Private msSharefileClientSecret As String = String.Empty

    Private Const msSharefileApplicationName As String = "Evlavel Framework"
    Private Const msSharefileRedirectURL As String = "https://secure.sharefile.com/oauth/oauthcomplete.aspx"

    ''' <summary>
    ''' The Authorisation Helper Class
    ''' </summary>
    ''' <remarks></remarks>
    Private moAuth As cShareFileAuthorisation = Nothing
    ''' <summary>
    ''' Filled on the first call to Employees that gets a list, and kept for the life of this
    ''' instance.
    ''' </summary>
    Private moEmployees As List(Of cShareFileEmployee)

#End Region

#Region "Properties"

    ''' <summary>
    ''' Property Set wrapper class to save us using the Interface
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SiteID() As String
    ''' <summary>
    ''' Client ID for this ShareFile API Connection
    ''' </summary>
    ''' <value>Client ID</value>
    ''' <returns>Client ID</returns>
    ''' <remarks></remarks>
    Public Property ClientID() As String
        Get
            Return msSharefileClientID
        End Get
        Set(ByVal value As String)
            msSharefileClientID = value
        End Set
    End Property

    ''' <summary>
    ''' Client Secret for this ShareFile API Connection
    ''' </summary>
    ''' <value>Client ID</value>
    ''' <returns>Client Secret</returns>
    ''' <remarks></remarks>
    Public Property ClientSecret() As String
        Get
            Return msSharefileClientSecret
        End Get
        Set(ByVal value As String)
            msSharefileClientSecret = value
        End Set
    End Property

    ''' <summary>
    ''' The ShareFile API Root URL
    ''' </summary>
    ''' <value></value>
    ''' <returns>The Root ShareFile API URL used for this Connection</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RootURL() As String
        Get
            Return msRootURL
        End Get
    End Property

    ''' <summary>
    ''' The ShareFile Authorisation Token Url
    ''' </summary>
    ''' <value></value>
    ''' <returns>The ShareFile Authorisation URL used for this Connection</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AuthorisationURL() As String
        Get
            Return msAuthorisationURL
        End Get
    End Property

    ''' <summary>
    ''' The ShareFile Company Domain
    ''' </summary>
    ''' <value>The Domain</value>
    ''' <returns>The Current Domain</returns>
    ''' <remarks></remarks>
    Public Property Hostname() As String
        Get
            Return msHostname
        End Get
        Set(ByVal value As String)
            ' Assigning Hostname is the only step that fills in the host, so it must come before
            ' Login and every other call. Both URLs are rebuilt from fixed templates rather than
            ' from their current values, so assigning a second hostname simply replaces the first;
            ' a token obtained from the old host stays in moAuth until Logout or expiry.
            msHostname = value
            msRootURL = String.Format("https://{0}.sf-api.com/sf/v3", value)
            msAuthorisationURL = String.Format("https://{0}.sf-api.com/oauth/token", value)
        End Set
    End Property

    ''' <summary>
    ''' The Connection Username
    ''' </summary>
    ''' <value>The Username</value>
    ''' <returns>The Current Username</returns>
    ''' <remarks></remarks>
    Public Property Username() As String
        Get
            Return msUsername
        End Get
        Set(ByVal value As String)
            msUsername = value
        End Set
    End Property

    ''' <summary>
    ''' The Connection Password
    ''' </summary>
    ''' <value>The Password</value>
    ''' <returns>The Current Password</returns>
    ''' <remarks></remarks>
    Public Property Password() As String
        Get
            Return msPassword
        End Get
        Set(ByVal value As String)
            msPassword = value
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Create a Valid ShareAPI Token for this Connection
    ''' </summary>
    ''' <returns>True or False if an exception occured</returns>
    ''' <remarks></remarks>
    Public Function Login() As Boolean Implements iKHShare.Login

        'Exists & has it expired?
        If moAuth IsNot Nothing AndAlso moAuth.Expired = False Then
            'Not Expired so we don't need to update the Token
            Return True
        End If

        ' Past the early return either no token has been obtained yet or the last one has expired,
        ' so a fresh password-grant request is made. The reader, request and response are declared
        ' outside the Try so the Finally block can release whatever an exception left open.
        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        Dim oStreamWriter As IO.Stream
        oReader = Nothing


        ' sResults stays empty unless the whole reply body is read; every exit test after the Try
        ' relies on that, so an exception anywhere in the request path ends in Return False.
        Dim sResults As String = String.Empty
        Dim oSB As New Text.StringBuilder
        ' Form body for the OAuth password grant. Each value is URL-encoded so separators inside
        ' it survive: a password of a&b=c is sent as a%26b%3dc, which keeps it from being split
        ' into extra form fields or cut short at the ampersand.
        oSB.Append("grant_type=password&client_id=")
        oSB.Append(HttpUtility.UrlEncode(msSharefileClientID))
        oSB.Append("&client_secret=")
        oSB.Append(HttpUtility.UrlEncode(msSharefileClientSecret))
        oSB.Append("&username=")
        oSB.Append(HttpUtility.UrlEncode(msUsername))
        oSB.Append("&password=")
        oSB.Append(HttpUtility.UrlEncode(msPassword))

        Try

            ' WebRequest.Create picks the HTTP implementation from the https scheme, which matches
            ' the HttpWebRequest variable. FileShareHandler.SetProxy receives the request together
            ' with this instance before any method, header or body is set, and every other request
            ' in the class is passed through it the same way.
            oRequest = Net.WebRequest.Create(msAuthorisationURL)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Method = "POST"
            ' The token endpoint is sent the credentials as form fields, so the content type has
            ' to match the encoding used to build oSB.
            oRequest.ContentType = "application/x-www-form-urlencoded"


            Dim encoding As New Text.UTF8Encoding
            ' The body is turned into UTF-8 bytes first because ContentLength must be set from the
            ' byte count before GetRequestStream is called; HttpWebRequest does not allow the
            ' length to change once the request stream has been opened.
            Dim byte1 As Byte() = encoding.GetBytes(oSB.ToString)
            oSB = Nothing

            ' Set the ContentLength property of the WebRequest.
            oRequest.ContentLength = byte1.Length

            ' Get the request stream.
            oStreamWriter = oRequest.GetRequestStream

            ' Write the data to the request stream.
            oStreamWriter.Write(byte1, 0, byte1.Length)
            ' Close the Stream object.
            oStreamWriter.Close()
            ' Close has already released the stream, and Dispose is wrapped separately so that a
            ' second release cannot throw into the outer Catch and discard a request whose body
            ' was written in full.
            Try
                oStreamWriter.Dispose()
            Catch ex As Exception

            End Try
            oStreamWriter = Nothing


            ' GetResponse sends the body and waits for the reply. For an HTTP error status, such
            ' as a rejected password, it throws a WebException instead of returning, so control
            ' jumps to the Catch with sResults still empty and the method returns False.
            oResponse = oRequest.GetResponse
            ' Clearing oRequest marks it as finished, so on the success path the Finally block
            ' finds nothing to release for the request.
            oRequest = Nothing

            If oResponse IsNot Nothing Then
                ' ReadToEnd loads the whole token reply into memory as one string, which
                ' NewAuthorisation parses after the Try.
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up
            ' Close and clean up the StreamReader
            Try
                ' Each release step has its own Try so one failing Close or Dispose does not stop
                ' the later ones. Once this block has run, oReader and oResponse are Nothing,
                ' which is what tells the Finally block that nothing is left to release.
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try


            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
        Finally
            ' On the success path all three variables were already set to Nothing, so this block
            ' only acts on what an exception left behind: a request that failed before or during
            ' GetResponse, or a reader or response abandoned partway through the read.
            If oRequest IsNot Nothing Then

                Try
                    ' Any exception raised while asking a leftover request for its stream is
                    ' absorbed by the enclosing Try, so cleanup always moves on to the reader and
                    ' the response.
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try

                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try

                    End If
                Catch ex As Exception

                End Try

                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try

            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If

                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try


        ' An empty body covers both a failed request and a reply with nothing in it, and both are
        ' reported the same way, as False.
        If Not String.IsNullOrEmpty(sResults) Then
            'set the Auth Token on the ShareFile Object Super Class        
            Dim oAuth As cShareFileAuthorisation = Nothing
            Try
                ' NewAuthorisation parses the raw JSON reply into the token object; if it throws,
                ' oAuth stays Nothing and the method returns False.
                oAuth = cShareFileAuthorisation.NewAuthorisation(sResults)
            Catch ex As Exception

            End Try
            If oAuth Is Nothing Then Return False

            ' A reply without an access token is rejected as well. In every False case moAuth
            ' keeps its previous value, so an expired token stays in place and Expired keeps
            ' reporting True until a later Login succeeds.
            If String.IsNullOrEmpty(oAuth.access_token) Then Return False
            ' Only a usable token replaces the stored one, and AuthorisationHeader reads it on
            ' every later request of every method.
            moAuth = oAuth
        Else
            ' damn?
            Return False
        End If

        Return True


    End Function

    ''' <summary>
    ''' Dropping the token makes Expired report True and AuthorisationHeader return String.Empty,
    ''' and the next Login then requests a new token. The cached employee list and the URLs are left
    ''' as they are.
    ''' </summary>
    Public Sub Logout() Implements iKHShare.Logout

        moAuth = Nothing

    End Sub

    Public ReadOnly Property Expired() As Boolean Implements iKHShare.Expired
        Get
            ' No token at all counts as expired, so callers can use this one check both before the
            ' first Login and after Logout.
            If moAuth Is Nothing Then Return True
            Return moAuth.Expired
        End Get
    End Property

    Public ReadOnly Property AuthorisationHeader() As String
        Get

            ' With no token the header text is empty. Every request method passes this straight to
            ' Headers.Add, which rejects an empty string, so a call made before Login fails inside
            ' its Try and returns that method's empty result.
            If moAuth Is Nothing Then Return String.Empty

            ' Returned as one "name: value" string because WebHeaderCollection.Add(String) splits
            ' its argument at the colon into the header name and its value.
            Return String.Format("Authorization: Bearer {0}", moAuth.access_token)

        End Get
    End Property

    ''' <summary>
    ''' Get The Specified Folder Data
    ''' </summary>
    ''' <param name="sId">The Shared API folder ID to Query by</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShareFolder(ByVal sId As String, ByVal bWithChildren As Boolean) As cShareFileFolder

        ' GET of one item's JSON, optionally with its children, using the same read-and-release
        ' pattern as Login but with no request body.
        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        oReader = Nothing

        Dim sResults As String = String.Empty
        Dim oSB As New Text.StringBuilder


        ' The item address is the root URL plus /Items(id). With an empty sId no key is added, so
        ' the request goes to the bare /Items collection and its reply is parsed as if it were a
        ' folder.
        oSB.Append(msRootURL)
        oSB.Append("/Items")

        If Not String.IsNullOrEmpty(sId) Then
            oSB.Append("(")
            oSB.Append(sId)
            oSB.Append(")")
        End If

        ' This is the only query parameter, so it opens with the question mark. For sId allshared
        ' and bWithChildren True the path ends in /Items(allshared)?$expand=Children; with False
        ' it ends at the closing bracket.
        If bWithChildren Then
            oSB.Append("?$expand=Children")
        End If

        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "GET"

            ' A non-success status throws here, so a missing or forbidden folder leaves sResults
            ' empty and the method returns Nothing.
            oResponse = oRequest.GetResponse
            oRequest = Nothing

            If oResponse IsNot Nothing Then
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up
            ' Close and clean up the StreamReader
            Try
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try


            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
        Finally
            ' For this GET the request only survives to the Finally when GetResponse itself threw;
            ' any error from the request-stream calls on it is absorbed by their own Try.
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try

                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try

                    End If
                Catch ex As Exception

                End Try

                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try

            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try

                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try

                    End If

                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try


        ' Failures of the request, of the parse and of the content are all reported alike as
        ' Nothing, so callers cannot tell them apart from the return value.
        If String.IsNullOrEmpty(sResults) Then Return Nothing
        Dim oFolder As cShareFileFolder = Nothing

        Try
            ' NewFolder turns the JSON into a cShareFileFolder; an exception during parsing is
            ' swallowed and leaves oFolder Nothing.
            oFolder = cShareFileFolder.NewFolder(sResults)
        Catch ex As Exception

        End Try


        If oFolder Is Nothing Then Return Nothing
        ' A parsed object with no Name is treated as not found, which also turns a reply that is
        ' valid JSON but not an item into Nothing.
        If String.IsNullOrEmpty(oFolder.Name) Then Return Nothing
        ' The folder runs its searches on the connection that fetched it.
        oFolder.MyShare = Me
        Return oFolder


    End Function

    ''' <summary>
    ''' Runs an advanced search for files under one parent, filtered by a creation start date taken
    ''' from dChangedAfter, and returns the deserialized query result, or Nothing when the request
    ''' or the parse fails.
    ''' </summary>
    Public Function RecentlyChangedFiles(ByVal sId As String, ByVal dChangedAfter As Date) As cShareFileQueryResult

        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        oReader = Nothing

        Dim sResults As String = String.Empty
        Dim oSB As New Text.StringBuilder


        ' AdvancedSearch takes its criteria in a JSON body rather than in the address, so the URL
        ' carries no item key and no query string.
        oSB.Append(msRootURL)
        oSB.Append("/Items/AdvancedSearch")

        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            ' The body is JSON here, unlike the form body of Login, and the content type has to
            ' say so.
            oRequest.ContentType = "application/json"


            Dim oSearchQuery As New cShareFileSearchForRecentFiles
            oSearchQuery.Query = New cShareFileQueryForRecentFiles
            ' The query is narrowed to items of type File under the single parent sId. The
            ' SearchQuery of an asterisk is sent as the text to match, which leaves the parent,
            ' the type and the date as the filters that narrow the result.
            oSearchQuery.Query.ItemTypes.Add("File")
            oSearchQuery.Query.ParentID.Add(sId)
            oSearchQuery.Query.SearchQuery = "*"

            ' The date is formatted as it is, without conversion to UTC, in 24-hour form: a time
            ' of 9:05:03 in the evening is written as 21:05:03 after the date part. A Kind of
            ' Local or Utc on dChangedAfter makes no difference to the text sent.
            oSearchQuery.Query.CreateStartDate = dChangedAfter.ToString("yyyy-MM-dd HH:mm:ss")


            Dim oSerializer As New JavaScriptSerializer()
            ' JavaScriptSerializer writes the public properties of oSearchQuery as JSON, including
            ' the nested Query object and its lists of item types and parent ids.
            Dim sJSONString As String = oSerializer.Serialize(oSearchQuery)

            ' now convert the raw JSON back into a normal String
            Dim encoding As New Text.UTF8Encoding
            Dim byte1 As Byte() = encoding.GetBytes(sJSONString)
            oSB = Nothing

            ' Set the ContentLength property of the WebRequest.
            oRequest.ContentLength = byte1.Length

            ' Get the request stream.
            Dim oStreamWriter As IO.Stream = oRequest.GetRequestStream

            ' Write the data to the request stream.
            oStreamWriter.Write(byte1, 0, byte1.Length)
            ' Close the Stream object.
            oStreamWriter.Close()
            Try
                oStreamWriter.Dispose()
            Catch ex As Exception

            End Try
            oStreamWriter = Nothing


            ' An error status throws from GetResponse, so the search returns Nothing both for a
            ' rejected query and for a network failure.
            oResponse = oRequest.GetResponse
            oRequest = Nothing

            If oResponse IsNot Nothing Then
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up
            ' Close and clean up the StreamReader
            Try
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try


            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
        Finally
            ' On this POST the request reaches the Finally still set when writing the body or
            ' GetResponse threw; the request-stream cleanup is then attempted and any error from
            ' it is absorbed.
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try

                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try

                    End If
                Catch ex As Exception

                End Try

                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try

            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try

                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try

                    End If

                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try


        ' No reply body means no result object, reported as Nothing before any parsing is tried.
        If String.IsNullOrEmpty(sResults) Then Return Nothing
        Dim oQueryResult As cShareFileQueryResult = Nothing


        Dim oSerializer2 As New JavaScriptSerializer()

        ' Maximum characters allowed in a JSON string
        Try

            ' JSON keys containing a dot cannot match a VB member name, so odata.metadata and
            ' odata.type are renamed to plain names before deserializing. The replacement runs
            ' over the whole text, so the same words inside string values, such as a file name,
            ' are renamed as well.
            sResults = sResults.Replace("odata.metadata", "MetaData")
            sResults = sResults.Replace("odata.type", "DataType")

            ' The serializer's default limit of 2,097,152 characters would make a long result list
            ' throw; raising it to Integer.MaxValue lets the whole reply deserialize. The
            ' serializers created elsewhere in this class keep the default limit.
            oSerializer2.MaxJsonLength = Integer.MaxValue
            oQueryResult = oSerializer2.Deserialize(Of cShareFileQueryResult)(sResults)

        Catch ex As Exception

        End Try

        ' A parse failure is swallowed, so Nothing comes back for it just as for a failed request.
        Return oQueryResult


    End Function

    ''' <summary>
    ''' Fetches a single item by id as a cShareFileChild. Unlike ShareFolder there is no child
    ''' expansion, and unlike GetFile an empty sId is not refused: it sends a GET to the bare /Items
    ''' collection.
    ''' </summary>
    Public Function ShareFile(ByVal sId As String) As cShareFileChild

        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        oReader = Nothing

        Dim sResults As String = String.Empty
        Dim oSB As New Text.StringBuilder

        oSB.Append(msRootURL)
        oSB.Append("/Items")

        If Not String.IsNullOrEmpty(sId) Then
            oSB.Append("(")
            oSB.Append(sId)
            oSB.Append(")")
        End If

        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "GET"

            ' As in the other GET methods, an error status throws here and the method ends with
            ' Nothing.
            oResponse = oRequest.GetResponse
            oRequest = Nothing

            If oResponse IsNot Nothing Then
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up
            ' Close and clean up the StreamReader
            Try
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try


            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
        Finally
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try

                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try


            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try

        If String.IsNullOrEmpty(sResults) Then Return Nothing
        Dim oChild As cShareFileChild = Nothing

        Try
            ' NewChild parses the JSON into the file object; an exception there is swallowed and
            ' leaves oChild Nothing.
            oChild = cShareFileChild.NewChild(sResults)
        Catch ex As Exception

        End Try

        If oChild Is Nothing Then Return Nothing
        ' An item without a Name is returned as Nothing, the same as a failed request or an
        ' unparseable reply.
        If String.IsNullOrEmpty(oChild.Name) Then Return Nothing
        Return oChild

    End Function

    ''' <summary>
    ''' Streams one item's content into a new local file. sDownloadedTo is an output: the full path
    ''' on success and String.Empty on any failure, so callers should test the Boolean rather than
    ''' the string alone.
    ''' </summary>
    Public Function DownloadFile(ByVal sId As String, ByVal sToFolder As String, ByVal sFileName As String, ByRef sDownloadedTo As String) As Boolean Implements iKHShare.DownloadFile

        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        ' Path.Combine adds a separator only when needed: a folder named out and a name a.txt give
        ' out\a.txt. If sFileName is itself a rooted path, Combine returns it unchanged and
        ' sToFolder is ignored.
        Dim sDownloadFilePath As String = IO.Path.Combine(sToFolder, sFileName)
        Dim bDownloaded As Boolean = False

        Dim oSB As New Text.StringBuilder

        oSB.Append(msRootURL)
        oSB.Append("/Items")

        ' The Download action is only added for a keyed item. With an empty sId the request goes
        ' to /Items instead, and whatever that address returns with a status of OK is written to
        ' the file.
        If Not String.IsNullOrEmpty(sId) Then
            oSB.Append("(")
            oSB.Append(sId)
            oSB.Append(")/Download")
        End If


        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "GET"

            ' GetResponse throws for error statuses, so only success statuses reach the status
            ' check below; a missing item or an expired token therefore ends in the Catch and the
            ' method returns False.
            oResponse = oRequest.GetResponse
            oRequest = Nothing

            If oResponse IsNot Nothing Then

                ' HttpWebRequest follows redirects by default, so the final response is
                ' normally the file itself with status OK. Found is accepted as well. Any
                ' other success status skips the copy, and the method then returns False.
                If oResponse.StatusCode = Net.HttpStatusCode.Found Or oResponse.StatusCode = Net.HttpStatusCode.OK Then

                    Dim buffer As Byte()
                    Dim iLength As Integer
                    ' ReDim with an upper bound of 8192 allocates 8193 bytes; each Read asks for
                    ' at most 8192, so the last element is never filled.
                    Dim numBytesToRead As Integer = 8192
                    ReDim buffer(numBytesToRead)
                    Dim oInStream As IO.BufferedStream = Nothing
                    Dim oWriteStream As IO.FileStream = Nothing

                    Try
                        ' BufferedStream wraps the network stream for the reads. If even creating
                        ' it fails, oInStream stays Nothing, every later step is skipped and
                        ' bDownloaded stays False.
                        oInStream = New IO.BufferedStream(oResponse.GetResponseStream()) ' Stream to read file
                    Catch
                    End Try

                    If oInStream IsNot Nothing Then
                        Try
                            ' FileMode.CreateNew throws if a file already exists at the path.
                            ' The exception is swallowed, nothing is written and the existing
                            ' file is kept, so the method returns False.
                            oWriteStream = New IO.FileStream(sDownloadFilePath, IO.FileMode.CreateNew) ' Stream to write file
                        Catch

                        End Try
                    End If

                    If oWriteStream IsNot Nothing Then
                        ' Read returns 0 only at the end of the response stream. A short read
                        ' greater than 0 is written as is and the loop carries on. A failed
                        ' read leaves bDownloaded False, and the part written is deleted below.
                        Try
                            Do
                                iLength = oInStream.Read(buffer, 0, numBytesToRead)
                                If iLength > 0 Then
                                    oWriteStream.Write(buffer, 0, iLength)
                                End If
                            Loop Until iLength = 0
                            ' Set only after Read has returned 0, so True means the whole response
                            ' body was copied to disk.
                            bDownloaded = True
                        Catch
                        End Try
                    End If


                    ' The write stream is closed and disposed before the delete check, because
                    ' File.Delete cannot remove a file that this process still holds open.
                    If oWriteStream IsNot Nothing Then
                        Try
                            oWriteStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oWriteStream.Dispose()
                        Catch ex As Exception

                        End Try
                        Try
                            If Not bDownloaded Then IO.File.Delete(sDownloadFilePath)
                        Catch ex As Exception

                        End Try
                        Try
                            oWriteStream = Nothing
                        Catch ex As Exception

                        End Try
                    End If

                    If oInStream IsNot Nothing Then
                        Try
                            oInStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oInStream.Dispose()
                        Catch ex As Exception

                        End Try
                        Try
                            oInStream = Nothing
                        Catch ex As Exception

                        End Try
                    End If


                End If


                ' The response stream is released here after the copy whether or not the status
                ' was accepted, so a status other than OK or Found does not hold the connection
                ' open.
                Try
                    oResponse.GetResponseStream.Close()
                Catch ex As Exception

                End Try

                Try
                    oResponse.GetResponseStream.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oResponse = Nothing
                Catch ex As Exception

                End Try

            End If

        Catch ex As Exception
            ' oops
        Finally
            ' A live request here means GetResponse threw; the download then returns False with
            ' nothing written, since no file stream was ever opened on that path.
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try

                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try


            End If


            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try


        ' test the file now exists or not and valid length and age etc
        If bDownloaded AndAlso IO.File.Exists(sDownloadFilePath) Then
            ' Success is a copy read to the end of the response into a file this call created.
            sDownloadedTo = sDownloadFilePath
            Return True
        End If


        ' Reached when the request threw, the status was neither OK nor Found, a file already
        ' existed at the path, or the copy failed. The ByRef output is cleared so that a value the
        ' caller passed in cannot be mistaken for a result.
        sDownloadedTo = String.Empty
        Return False


    End Function

    ''' <summary>
    ''' Create a new folder in ShareFile
    ''' </summary>
    ''' <param name="sParentID">The Parent Folder ID</param>
    ''' <param name="sName">The New Folder Name</param>
    ''' <returns>Nothing or the New Folder Object</returns>
    ''' <remarks></remarks>
    Public Function ShareCreateFolder(ByVal sParentID As String, ByVal sName As String, ByVal sDescription As String) As cShareFileFolder

        ' Creates a child folder under sParentID and returns it as a cShareFileFolder bound to
        ' this connection, or Nothing when any step fails.
        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        oReader = Nothing

        Dim sResults As String = String.Empty
        Dim oSB As New Text.StringBuilder
        oSB.Append(msRootURL)
        oSB.Append("/Items")

        ' An empty parent id is refused before any request is built, because the address needs a
        ' parent key in front of the Folder action.
        If String.IsNullOrEmpty(sParentID) Then Return Nothing
        oSB.Append("(")
        oSB.Append(sParentID)
        oSB.Append(")/Folder")

        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            oRequest.ContentType = "application/json"

            ' The new folder's Name and Description go in the JSON body; JavaScriptSerializer
            ' writes a Nothing string as null rather than leaving the property out.
            Dim oAddFolder As New cShareFileAddFolder
            oAddFolder.Name = sName
            oAddFolder.Description = sDescription



            Dim oSerializer As New JavaScriptSerializer()
            Dim sJSONString As String = oSerializer.Serialize(oAddFolder)

            ' now convert the raw JSON back into a normal String
            Dim encoding As New Text.UTF8Encoding
            Dim byte1 As Byte() = encoding.GetBytes(sJSONString)
            oSB = Nothing

            ' Set the ContentLength property of the WebRequest.
            oRequest.ContentLength = byte1.Length

            ' Get the request stream.
            Dim oStreamWriter As IO.Stream = oRequest.GetRequestStream

            ' Write the data to the request stream.
            oStreamWriter.Write(byte1, 0, byte1.Length)
            ' Close the Stream object.
            oStreamWriter.Close()
            Try
                oStreamWriter.Dispose()
            Catch ex As Exception

            End Try
            oStreamWriter = Nothing


            ' The reply is parsed below with the same NewFolder that ShareFolder uses, so it has
            ' to describe a folder with a Name for this method to return an object.
            oResponse = oRequest.GetResponse
            oRequest = Nothing

            If oResponse IsNot Nothing Then
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up

            ' Close and clean up the StreamReader
            Try
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try


            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try


            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
        Finally
            ' Reaching here with the request still set means the body write or GetResponse threw;
            ' the folder is then reported as Nothing even if the server went on to create it.
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try


            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try

        If String.IsNullOrEmpty(sResults) Then Return Nothing
        Dim oFolder As cShareFileFolder = Nothing

        Try
            oFolder = cShareFileFolder.NewFolder(sResults)
        Catch ex As Exception

        End Try

        ' A reply that parses but has no Name is reported as Nothing, exactly as a failed request
        ' would be.
        If oFolder Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(oFolder.Name) Then Return Nothing
        ' The folder runs its searches on the connection that fetched it.
        oFolder.MyShare = Me
        Return oFolder

    End Function

    ''' <summary>
    ''' Posts one recipient's email and names to the Users endpoint and returns the Id found in the
    ''' reply, or String.Empty when the request, the parse or the Id lookup fails. ShareCreateLink
    ''' calls it once for every recipient.
    ''' </summary>
    Public Function ShareCreateUser(ByVal oRecipient As FileShareRecipient) As String

        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        oReader = Nothing

        Dim sResults As String = String.Empty
        Dim oSB As New Text.StringBuilder
        oSB.Append(msRootURL)
        ' The query flags are fixed for every user created through this class; none of them depend
        ' on the recipient.
        oSB.Append("/Users?pushCreatorDefaultSettings=false&addshared=true&notify=true&ifNecessary=true&addPersonal=true")

        Dim sUserID As String

        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            oRequest.ContentType = "application/json"

            Dim oAddUser As New cShareFileCreateUser
            ' Only Email, FirstName and LastName are copied from the FileShareRecipient. A Nothing
            ' oRecipient throws here inside the Try and ends in String.Empty.
            oAddUser.Email = oRecipient.Email
            oAddUser.FirstName = oRecipient.FirstName
            oAddUser.LastName = oRecipient.LastName


            Dim oSerializer As New JavaScriptSerializer()
            Dim sJSONString As String = oSerializer.Serialize(oAddUser)

            ' now convert the raw JSON back into a normal String
            Dim encoding As New Text.UTF8Encoding
            Dim byte1 As Byte() = encoding.GetBytes(sJSONString)
            oSB = Nothing

            ' Set the ContentLength property of the WebRequest.
            oRequest.ContentLength = byte1.Length

            ' Get the request stream.
            Dim oStreamWriter As IO.Stream = oRequest.GetRequestStream

            ' Write the data to the request stream.
            oStreamWriter.Write(byte1, 0, byte1.Length)
            ' Close the Stream object.
            oStreamWriter.Close()
            Try
                oStreamWriter.Dispose()
            Catch ex As Exception

            End Try
            oStreamWriter = Nothing


            ' A refused user, for example one the token may not create, throws here and leaves
            ' sResults empty, which returns String.Empty.
            oResponse = oRequest.GetResponse
            oRequest = Nothing

            If oResponse IsNot Nothing Then
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up
            ' Close and clean up the StreamReader
            Try
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try


            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try

            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
        Finally
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try


            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try


        ' With no body there is nothing to read an Id from, so the empty string doubles as the
        ' failure value.
        If String.IsNullOrEmpty(sResults) Then Return String.Empty


        Try
            Dim oSerializer1 As New JavaScriptSerializer()
            ' Deserialize(Of Object) turns a JSON object into a dictionary keyed by property name,
            ' so item("Id") is a late-bound dictionary lookup. A reply without an Id key throws,
            ' and the Catch turns that into String.Empty; Trim removes surrounding whitespace
            ' before the id is used as a share recipient.
            Dim oResult As Object = oSerializer1.Deserialize(Of [Object])(sResults)
            sUserID = oResult.item("Id").ToString.Trim

        Catch ex As Exception
            Return String.Empty
        End Try


        Return sUserID


    End Function

    ''' <summary>
    ''' Creates a share of the item sParentID for a list of recipients and returns the share's Uri,
    ''' or String.Empty on any failure. The share requires login and expires thirty days after the
    ''' current local date.
    ''' </summary>
    Public Function ShareCreateLink(ByVal sParentID As String, ByVal oRecipients As List(Of FileShareRecipient)) As String Implements iKHShare.ShareCreateLink

        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        oReader = Nothing

        Dim sResults As String = String.Empty
        Dim oSB As New Text.StringBuilder
        oSB.Append(msRootURL)
        oSB.Append("/Shares?notify=false")


        Dim sShareLink As String

        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            oRequest.ContentType = "application/json"

            Dim oNewLink As New cShareFileAPIMailItemFreeShare
            ' Only the date part of now plus thirty days is sent, so the expiry lands on a day
            ' boundary rather than exactly thirty days to the minute; a call late in the evening
            ' and one early the same morning send the same date.
            oNewLink.ExpirationDate = DateTime.Now.AddDays(30).ToString("yyyy-MM-dd")
            oNewLink.RequireLogin = True

            Dim oItem As New cShareFileItem
            ' The share covers exactly one item, identified by sParentID; unlike
            ' ShareCreateFolder, an empty id is not refused before the request.
            oItem.Id = sParentID
            oNewLink.Items.Add(oItem)

            ' Each recipient costs its own user-creation request, made while this share
            ' request is still open and before its body is written. A recipient whose creation
            ' fails ends the method with String.Empty.
            For Each oFileShareRecipient In oRecipients

                Dim oRecipient As New cShareFileRecipient
                Dim oRecipientUser As New cShareFileUser
                ' oRecipient holds a reference to oRecipientUser, so the Id set on the next line
                ' is seen through oRecipient without assigning it again.
                oRecipient.User = oRecipientUser

                oRecipientUser.Id = Me.ShareCreateUser(oFileShareRecipient)
                If String.IsNullOrEmpty(oRecipientUser.Id) Then Return String.Empty

                oNewLink.Recipients.Add(oRecipient)


            Next


            ' With an empty oRecipients list the loop adds nothing and the share is posted with no
            ' recipients. A Nothing list makes For Each throw, which the Catch turns into
            ' String.Empty.
            Dim oSerializer As New JavaScriptSerializer()
            Dim sJSONString As String = oSerializer.Serialize(oNewLink)

            ' now convert the raw JSON back into a normal String
            Dim encoding As New Text.UTF8Encoding
            Dim byte1 As Byte() = encoding.GetBytes(sJSONString)
            oSB = Nothing

            ' Set the ContentLength property of the WebRequest.
            oRequest.ContentLength = byte1.Length

            ' Get the request stream.
            Dim oStreamWriter As IO.Stream = oRequest.GetRequestStream

            ' Write the data to the request stream.
            oStreamWriter.Write(byte1, 0, byte1.Length)
            ' Close the Stream object.
            oStreamWriter.Close()
            Try
                oStreamWriter.Dispose()
            Catch ex As Exception

            End Try
            oStreamWriter = Nothing


            ' By the time this runs, one user-creation request per recipient has already
            ' completed, so a failure here can leave those users created with no share returned.
            oResponse = oRequest.GetResponse
            oRequest = Nothing

            If oResponse IsNot Nothing Then
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up
            ' Close and clean up the StreamReader
            Try
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try


            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try

            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
        Finally
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try


            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try

        If String.IsNullOrEmpty(sResults) Then Return String.Empty

        Try
            Dim oSerializer1 As New JavaScriptSerializer()
            Dim oResult As Object = oSerializer1.Deserialize(Of [Object])(sResults)
            ' The reply is read the same late-bound way as in ShareCreateUser, taking the Uri
            ' value; a reply without that key gives String.Empty.
            sShareLink = oResult.item("Uri").ToString.Trim

        Catch ex As Exception
            Return String.Empty
        End Try

        Return sShareLink


    End Function


    ''' <summary>
    ''' Interface entry point for a folder without its children. The extra Try only matters for an
    ''' exception ShareFolder lets out, and that is returned as Nothing too.
    ''' </summary>
    Public Function GetFolder(ByVal sId As String) As iKHShareFolder Implements iKHShare.GetFolder
        Dim oFolder As cShareFileFolder = Nothing

        Try
            oFolder = ShareFolder(sId, False)
        Catch ex As Exception

        End Try

        Return oFolder

    End Function

    ''' <summary>
    ''' allshared is passed as an ordinary item id, so the request becomes /Items(allshared) and its
    ''' reply is parsed like any other folder.
    ''' </summary>
    Public Function SharingRootFolder() As iKHShareFolder Implements iKHShare.SharingRootFolder
        Return GetFolder("allshared")
    End Function

    Public Function GetFile(ByVal sId As String) As iKHShareFile Implements iKHShare.GetFile

        Dim oFile As cShareFileChild = Nothing

        ' Unlike ShareFile, an empty id returns Nothing here without contacting the server.
        If String.IsNullOrEmpty(sId) Then Return Nothing

        Try
            oFile = ShareFile(sId)
        Catch ex As Exception

        End Try

        Return oFile


    End Function

    ''' <summary>
    ''' Two-stage upload. A GET to the folder's Upload action returns a specification that
    ''' cShareFileUploader parses; oUpload.Upload is then called with the folder id and the local
    ''' path, and each uploaded file is fetched again so the caller gets full item objects.
    ''' </summary>
    Public Function UploadFile(ByVal sFolderID As String, ByVal sLocalPath As String, ByVal sTitle As String, ByVal sDescription As String) As List(Of iKHShareFile) Implements iKHShare.UploadFile

        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        oReader = Nothing

        Dim sResults As String = String.Empty
        Dim oSB As New Text.StringBuilder
        ' bAddedParams records whether the question mark has been written, so the first query
        ' parameter starts with it and each later one with an ampersand. With a title but no
        ' description the address gets ?title=, then &clientCreatedDateUTC=, then
        ' &clientModifiedDateUTC=.
        Dim bAddedParams As Boolean = False


        Dim oUpload As cShareFileUploader
        Dim oUploadedFiles As List(Of iKHShareFile)

        oSB.Append(msRootURL)
        oSB.Append("/Items")

        ' With an empty sFolderID the Upload action is not added, and the parameters attach to
        ' /Items itself.
        If Not String.IsNullOrEmpty(sFolderID) Then
            oSB.Append("(")
            oSB.Append(sFolderID)
            oSB.Append(")/Upload")
        End If

        If Not String.IsNullOrEmpty(sTitle) Then
            If Not bAddedParams Then
                oSB.Append("?")
                bAddedParams = True
            Else
                oSB.Append("&")
            End If
            oSB.Append("title=")
            ' Title and description are URL-encoded so spaces and ampersands stay inside one
            ' parameter: a title of Q1 & Q2 is sent as Q1+%26+Q2.
            oSB.Append(HttpUtility.UrlEncode(sTitle))
        End If

        If Not String.IsNullOrEmpty(sDescription) Then
            If Not bAddedParams Then
                oSB.Append("?")
                bAddedParams = True
            Else
                oSB.Append("&")
            End If
            oSB.Append("details=")
            oSB.Append(HttpUtility.UrlEncode(sDescription))
        End If

        ' The two date parameters are always sent, so after this point bAddedParams is True and
        ' the next one always starts with an ampersand.
        If Not bAddedParams Then
            oSB.Append("?")
            bAddedParams = True
        Else
            oSB.Append("&")
        End If
        oSB.Append("clientCreatedDateUTC=")
        ' The creation time is written as UTC date, a T, UTC time and a trailing Z, then
        ' URL-encoded, so a time of 09:05:03 travels as 09%3a05%3a03. These file-time reads sit
        ' before the Try, so any exception they raise reaches the caller instead of becoming
        ' Nothing.
        oSB.Append(HttpUtility.UrlEncode(IO.File.GetCreationTimeUtc(sLocalPath).ToString("yyyy-MM-dd") & "T" & IO.File.GetCreationTimeUtc(sLocalPath).ToString("HH:mm:ss") & "Z"))

        If Not bAddedParams Then
            oSB.Append("?")
            bAddedParams = True
        Else
            oSB.Append("&")
        End If
        oSB.Append("clientModifiedDateUTC=")
        ' Same format for the last write time, read through GetLastWriteTimeUtc.
        oSB.Append(HttpUtility.UrlEncode(IO.File.GetLastWriteTimeUtc(sLocalPath).ToString("yyyy-MM-dd") & "T" & IO.File.GetLastWriteTimeUtc(sLocalPath).ToString("HH:mm:ss") & "Z"))


        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            ' The upload specification is fetched with a plain GET; no file content is sent on
            ' this request.
            oRequest.Method = "GET"

            oResponse = oRequest.GetResponse
            oRequest = Nothing

            If oResponse IsNot Nothing Then
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up
            ' Close and clean up the StreamReader
            Try
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try


            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
        Finally
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try
            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try


        ' No specification means no upload; Nothing is returned before the uploader is created.
        If String.IsNullOrEmpty(sResults) Then Return Nothing


        oUpload = Nothing
        Try
            oUpload = cShareFileUploader.NewUploader(sResults)
        Catch ex As Exception

        End Try


        ' MyShare is set before ChunkUri is checked so the uploader has this connection; an empty
        ' ChunkUri ends the method with Nothing before Upload is called.
        If oUpload Is Nothing Then Return Nothing
        oUpload.MyShare = Me
        If String.IsNullOrEmpty(oUpload.ChunkUri) Then Return Nothing

        ' ok, now we can start sending chunks to the upload URL

        Dim oUploadResult As cShareFileUploadResult = Nothing
        oUploadedFiles = New List(Of iKHShareFile)

        Try
            ' Exceptions from Upload are swallowed, leaving oUploadResult Nothing, which the check
            ' below reports as Nothing.
            oUploadResult = oUpload.Upload(sFolderID, sLocalPath)
        Catch ex As Exception

        End Try
        If oUpload IsNot Nothing Then
            oUpload = Nothing
        End If

        ' A result that reports UploadError is treated like no result at all. On success every
        ' entry in UploadedFiles is fetched again; a failed fetch makes GetFile return Nothing,
        ' and that Nothing is still added, so the list keeps one entry per uploaded file.
        If oUploadResult IsNot Nothing AndAlso Not oUploadResult.UploadError Then
            For Each oUpFile In oUploadResult.UploadedFiles

                ' Each uploaded file is fetched again through this connection.
                Dim oUploadedFile As iKHShareFile = Me.GetFile(oUpFile.id)

                oUploadedFiles.Add(oUploadedFile)

            Next

            Return oUploadedFiles
        Else
            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' Interface wrapper over ShareCreateFolder; the folder it returns already has MyShare set, and
    ''' any exception becomes Nothing.
    ''' </summary>
    Public Function CreateFolder(ByVal sParentID As String, ByVal sName As String, ByVal sDescription As String) As iKHShareFolder Implements iKHShare.CreateFolder
        Try
            Return ShareCreateFolder(sParentID, sName, sDescription)
        Catch

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Private helper used by DoShare in this class: a GET of the account's employee list, parsed
    ''' into cShareFileEmployee objects and kept in moEmployees.
    ''' </summary>
    Private Function Employees() As List(Of cShareFileEmployee)

        ' Once set, the cache is returned without a request.
        If Not moEmployees Is Nothing Then Return moEmployees

        Dim oEmployeeList As cShareFileEmployeeList
        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        oReader = Nothing

        Dim sResults As String = String.Empty

        Dim oSB As New Text.StringBuilder

        oSB.Append(msRootURL)
        oSB.Append("/Accounts/Employees")

        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "GET"

            oResponse = oRequest.GetResponse
            oRequest = Nothing

            If oResponse IsNot Nothing Then
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up
            ' Close and clean up the StreamReader
            Try
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try


            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
        Finally
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try

                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try
            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try

        ' Neither the renaming nor Deserialize sits inside a Try, so a reply that cannot be parsed
        ' throws out of this method. DoShare calls it inside its own Try, where that exception
        ' ends the share with Nothing.
        Dim oSerializer As New JavaScriptSerializer()

        ' FIRST MASSAGE TO ENSURR OUR EXTENDED SERIAZLER CAN ACTUALLY UNDERSTAND IT.
        sResults = sResults.Replace("odata.metadata", "MetaData")
        sResults = sResults.Replace("odata.type", "DataType")


        oEmployeeList = oSerializer.Deserialize(Of cShareFileEmployeeList)(sResults)

        ' A failed request gives no list, and nothing is cached, so the next call asks again.
        If oEmployeeList Is Nothing Then
            Return New List(Of cShareFileEmployee)
        End If

        If oEmployeeList.value Is Nothing Then
            ' A reply with no value array is cached as an empty list, so unlike a failed request
            ' it is not asked for again, and DoShare then posts an empty parameter list.
            moEmployees = New List(Of cShareFileEmployee)
            Return moEmployees
        End If


        ' The same list object is handed to every caller from now on, so a caller that changes the
        ' returned list also changes the cache.
        moEmployees = oEmployeeList.value

        Return moEmployees

    End Function

    ''' <summary>
    ''' This grants every confirmed, enabled employee access to the item sParentID in one bulk
    ''' request. It returns True when the server accepts the request, and Nothing when it fails.
    ''' </summary>
    Public Function DoShare(ByVal sParentID As String, ByVal sFolderName As String) As Object Implements iKHShare.DoShare

        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        oReader = Nothing

        Dim sResults As String = String.Empty
        Dim bShared As Boolean = False
        Dim oSB As New Text.StringBuilder
        oSB.Append(msRootURL)
        oSB.Append("/Items")

        ' An empty item id returns Nothing before any request, the same value a failed share
        ' returns.
        If String.IsNullOrEmpty(sParentID) Then Return Nothing
        oSB.Append("(")
        oSB.Append(sParentID)
        oSB.Append(")/AccessControls/BulkSet")

        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            oRequest.ContentType = "application/json"

            Dim oAccessShare As New cShareFileAccessShare
            ' The message carries the folder name: for sFolderName Reports it reads Sharing
            ' Folder: Reports.
            oAccessShare.NotifyMessage = "Sharing Folder: " & sFolderName

            ' Employees() may make its own GET here, while this POST is created but not yet sent.
            For Each oEmployee In Employees()

                If oEmployee.IsConfirmed AndAlso Not oEmployee.IsDisabled Then
                    Dim oParam As New cShareFileAccessControlParameter
                    Dim oPrincipal As New cShareFileSendShareRecipientUserUser
                    oPrincipal.Id = oEmployee.Id

                    ' Principal is assigned on oParam.AccessControl directly, so a new
                    ' cShareFileAccessControlParameter has to come with that member already
                    ' created, or this line throws and the share returns Nothing.
                    oParam.AccessControl.Principal = oPrincipal

                    oAccessShare.AccessControlParams.Add(oParam)

                End If

            Next

            Dim oSerializer As New JavaScriptSerializer()
            Dim sJSONString As String = oSerializer.Serialize(oAccessShare)

            ' now convert the raw JSON back into a normal String
            Dim encoding As New Text.UTF8Encoding
            Dim byte1 As Byte() = encoding.GetBytes(sJSONString)
            oSB = Nothing

            ' Set the ContentLength property of the WebRequest.
            oRequest.ContentLength = byte1.Length

            ' Get the request stream.
            Dim oStreamWriter As IO.Stream = oRequest.GetRequestStream

            ' Write the data to the request stream.
            oStreamWriter.Write(byte1, 0, byte1.Length)
            ' Close the Stream object.
            oStreamWriter.Close()
            Try
                oStreamWriter.Dispose()
            Catch ex As Exception

            End Try
            oStreamWriter = Nothing


            oResponse = oRequest.GetResponse
            oRequest = Nothing
            ' bShared is set only after GetResponse returns, and GetResponse throws for error
            ' statuses, so True means the server answered this POST with a success status.
            bShared = True

            If oResponse IsNot Nothing Then
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up
            ' Close and clean up the StreamReader
            Try
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try


            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try

            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
        Finally
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try

                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try

            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try

        ' The reply body is read but never used.
        If Not bShared Then Return Nothing

        Return True


    End Function

    ''' <summary>
    ''' Update the Name of a File
    ''' </summary>
    ''' <param name="oFile">The Existing ShareFile Object to Rename</param>
    ''' <param name="sNewName">The New Name to set on the object</param>
    ''' <returns>Nothing if an error occured or the Newly Renamed Folder has success</returns>
    ''' <remarks></remarks>
    Public Function RenameFile(ByVal oFile As cShareFileChild, ByVal sNewName As String) As cShareFileChild Implements iKHShare.RenameFile

        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        oReader = Nothing

        Dim sResults As String = String.Empty
        Dim oSB As New Text.StringBuilder
        oSB.Append(msRootURL)
        oSB.Append("/Items")
        ' The item is addressed by oFile.StreamID rather than by an item Id. This read comes
        ' before the Try, so a Nothing oFile throws to the caller.
        If String.IsNullOrEmpty(oFile.StreamID) Then Return Nothing
        oSB.Append("(")
        oSB.Append(oFile.StreamID)
        oSB.Append(")?overwrite=false")

        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            ' HttpWebRequest accepts PATCH as a custom method string. The body is whatever
            ' cShareFileRename serializes to, built from sNewName alone.
            oRequest.Method = "PATCH"
            oRequest.ContentType = "application/json"

            Dim oRename As New cShareFileRename(sNewName)

            Dim oSerializer As New JavaScriptSerializer()
            Dim sJSONString As String = oSerializer.Serialize(oRename)

            ' now convert the raw JSON back into a normal String
            Dim encoding As New Text.UTF8Encoding
            Dim byte1 As Byte() = encoding.GetBytes(sJSONString)
            oSB = Nothing

            ' Set the ContentLength property of the WebRequest.
            oRequest.ContentLength = byte1.Length

            ' Get the request stream.
            Dim oStreamWriter As IO.Stream = oRequest.GetRequestStream

            ' Write the data to the request stream.
            oStreamWriter.Write(byte1, 0, byte1.Length)
            ' Close the Stream object.
            oStreamWriter.Close()
            Try
                oStreamWriter.Dispose()
            Catch ex As Exception

            End Try
            oStreamWriter = Nothing


            ' A rejected rename, such as a name the server refuses, throws here and ends in
            ' Nothing.
            oResponse = oRequest.GetResponse
            oRequest = Nothing

            If oResponse IsNot Nothing Then
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up
            ' Close and clean up the StreamReader
            Try
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try


            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try

            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
        Finally
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try

                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try

            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try

        If String.IsNullOrEmpty(sResults) Then Return Nothing

        ' The PATCH reply is only checked for being non-empty. The object returned comes from a
        ' fresh GetFile by the same StreamID, which costs a second request and gives Nothing if
        ' that fetch fails, even though the rename itself went through.
        Return GetFile(oFile.StreamID)


    End Function


    ''' <summary>
    ''' Deletes one item; success is simply the absence of an exception, since GetResponse throws
    ''' for any error status.
    ''' </summary>
    Public Function DeleteFile(ByVal sId As String) As Boolean Implements iKHShare.DeleteFile

        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        oReader = Nothing

        Dim sResults As String = String.Empty
        ' Starts True and is cleared only in the Catch, so a DELETE that answers with a success
        ' status and an empty body still counts as done.
        Dim bDeleteOK As Boolean = True
        Dim oSB As New Text.StringBuilder
        oSB.Append(msRootURL)
        oSB.Append("/Items")
        If String.IsNullOrEmpty(sId) Then Return False
        oSB.Append("(")
        oSB.Append(sId)
        oSB.Append(")?singleversion=false&forceSync=false")

        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "DELETE"

            ' A missing item or an expired token throws here and makes the method return False.
            oResponse = oRequest.GetResponse
            oRequest = Nothing

            If oResponse IsNot Nothing Then
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up
            ' Close and clean up the StreamReader
            Try
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try


            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try

            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
            bDeleteOK = False
        Finally
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try

                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try

            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try

        Return bDeleteOK

    End Function


    ''' <summary>
    ''' Asks the API for a web-app link to one folder and returns its Uri. An empty folderid or an
    ''' empty reply gives Nothing, while a failed parse or a link without a Uri gives String.Empty;
    ''' String.IsNullOrEmpty covers both.
    ''' </summary>
    Public Function KHFolderAccessURL(ByVal folderid As String) As String Implements iKHShare.KHFolderAccessURL


        Dim oLink As cShareFileFolderLink

        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        oReader = Nothing

        Dim sResults As String = String.Empty

        Dim oSB As New Text.StringBuilder

        oSB.Append(msRootURL)

        oSB.Append("/Items")

        ' Checked after the root and /Items are appended but before any request is made.
        If String.IsNullOrEmpty(folderid) Then Return Nothing

        oSB.Append("(")
        oSB.Append(folderid)
        oSB.Append(")/WebAppLink")


        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            oRequest.ContentLength = 0 'POST MUST HAVE A VALUE EVEN FOR NO CONTENT

            oResponse = oRequest.GetResponse
            oRequest = Nothing

            If oResponse IsNot Nothing Then
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up
            ' Close and clean up the StreamReader
            Try
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try


            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
        Finally
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try
            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try


        If String.IsNullOrEmpty(sResults) Then Return Nothing

        sResults = sResults.Replace("odata.metadata", "MetaData")
        sResults = sResults.Replace("odata.type", "DataType")


        Dim oSerializer As New JavaScriptSerializer()

        oLink = Nothing
        Try
            ' Parsed after the same odata key renaming as the search results, into
            ' cShareFileFolderLink, with parse errors swallowed.
            oLink = oSerializer.Deserialize(Of cShareFileFolderLink)(sResults)
        Catch ex As Exception

        End Try

        ' Both a missing link object and one with no Uri come back as String.Empty.
        If oLink Is Nothing Then Return String.Empty
        If String.IsNullOrEmpty(oLink.Uri) Then Return String.Empty
        Return oLink.Uri


    End Function


    Public Function KHFolderPermissionsURL(ByVal folderid As String) As String Implements iKHShare.KHFolderPermissionsURL
        Return String.Empty
    End Function


    ''' <summary>
    ''' Creates a share of type Request on sFolderID and returns the parsed reply as a
    ''' cShareFileRequest. With bEmailThroughAPI the body is a mail request carrying addresses,
    ''' subject and body; otherwise a Request share with a title and dates is posted.
    ''' </summary>
    Public Function ShareRequest(ByVal bEmailThroughAPI As Boolean, ByVal sFolderID As String, ByVal sSubject As String, ByVal sBody As String, ByVal sUsers As List(Of String)) As cShareFileRequest Implements iKHShare.ShareRequest

        Dim oLink As cShareFileRequest

        Dim oReader As IO.StreamReader
        Dim oRequest As Net.HttpWebRequest = Nothing
        Dim oResponse As Net.HttpWebResponse = Nothing

        oReader = Nothing

        Dim sResults As String = String.Empty

        Dim oSB As New Text.StringBuilder

        oSB.Append(msRootURL)

        ' The endpoint is chosen here and the body below must match it: the mail request goes to
        ' Shares/Request, the plain request to Shares with notify=false.
        If bEmailThroughAPI Then
            oSB.Append("/Shares/Request")
        Else
            oSB.Append("/Shares?notify=false")
        End If

        ' The folder id is checked after the endpoint is chosen but before any request is made; an
        ' empty one returns Nothing.
        If String.IsNullOrEmpty(sFolderID) Then Return Nothing

        Try

            oRequest = Net.WebRequest.Create(oSB.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            oRequest.ContentType = "application/json"

            Dim oSerializer As New JavaScriptSerializer()

            Dim sJSONString As String


            If bEmailThroughAPI Then
                ' THis one generates an email
                Dim sTheUsers As New List(Of String)

                ' Only non-empty entries containing an @ are kept, so x@y, an empty string and z
                ' yield just x@y. A Nothing sUsers throws here, and the method then returns
                ' Nothing because no reply is read.
                For Each sUser In sUsers
                    If Not String.IsNullOrEmpty(sUser) Then
                        If sUser.IndexOf("@") > -1 Then
                            sTheUsers.Add(sUser)
                        End If
                    End If
                Next


                ' Subject and body travel inside the mail request; login is not required, user
                ' information is, and a notice on upload is asked for.
                Dim oMailRequest As New cShareFileAPIMailRequest
                oMailRequest.FolderId = sFolderID
                oMailRequest.Emails = sTheUsers
                oMailRequest.Subject = sSubject
                oMailRequest.Body = sBody
                oMailRequest.CCSender = False 'non-licensed user can't use this
                oMailRequest.NotifyOnUpload = True
                oMailRequest.RequireLogin = False
                oMailRequest.RequireUserInfo = True
                oMailRequest.ExpirationDays = -1
                sJSONString = oSerializer.Serialize(oMailRequest)

            Else
                ' this one doesn't
                Dim oParent As New cShareFileParent
                oParent.Id = sFolderID

                Dim oRecipients As New List(Of cShareFileRecipient)

                Dim oAPIRequest As New cShareFileAPINonMailRequest
                ' The plain request uses sSubject as its title; sBody is not sent in this branch.
                oAPIRequest.ShareType = "Request"
                oAPIRequest.Title = sSubject

                oAPIRequest.Recipients = oRecipients
                oAPIRequest.Parent = oParent
                ' Expiration and tracking dates are both seven days from the local date, date part
                ' only, so the time of day is dropped.
                oAPIRequest.ExpirationDate = DateAdd(DateInterval.Day, 7, DateTime.Now).ToString("yyyy-MM-dd")
                oAPIRequest.RequireLogin = False
                oAPIRequest.RequireUserInfo = True
                oAPIRequest.TrackUntilDate = DateAdd(DateInterval.Day, 7, DateTime.Now).ToString("yyyy-MM-dd")
                oAPIRequest.SendFrequency = -1
                oAPIRequest.SendInterval = -1
                sJSONString = oSerializer.Serialize(oAPIRequest)

            End If





            ' now convert the raw JSON back into a normal String
            Dim encoding As New Text.UTF8Encoding
            Dim byte1 As Byte() = encoding.GetBytes(sJSONString)
            oSB = Nothing

            ' Set the ContentLength property of the WebRequest.
            oRequest.ContentLength = byte1.Length

            ' Get the request stream.
            Dim oStreamWriter As IO.Stream = oRequest.GetRequestStream

            ' Write the data to the request stream.
            oStreamWriter.Write(byte1, 0, byte1.Length)
            ' Close the Stream object.
            oStreamWriter.Close()
            Try
                oStreamWriter.Dispose()
            Catch ex As Exception

            End Try
            oStreamWriter = Nothing


            oResponse = oRequest.GetResponse
            oRequest = Nothing

            If oResponse IsNot Nothing Then
                oReader = New IO.StreamReader(oResponse.GetResponseStream())
                sResults = oReader.ReadToEnd()
            End If

            ' clean things up
            ' Close and clean up the StreamReader
            Try
                oReader.Close()
            Catch ex As Exception

            End Try

            Try
                oReader.Dispose()
            Catch ex As Exception

            End Try

            Try
                oReader = Nothing
            Catch ex As Exception

            End Try


            Try
                oResponse.GetResponseStream.Close()
            Catch ex As Exception

            End Try

            Try
                oResponse.GetResponseStream.Dispose()
            Catch ex As Exception

            End Try


            Try
                oResponse = Nothing
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' oops
        Finally
            If oRequest IsNot Nothing Then

                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
                Try
                    oRequest = Nothing
                Catch ex As Exception

                End Try
            End If

            If oReader IsNot Nothing Then

                Try
                    oReader.Close()
                Catch ex As Exception

                End Try

                Try
                    oReader.Dispose()
                Catch ex As Exception

                End Try

                Try
                    oReader = Nothing
                Catch ex As Exception

                End Try

            End If

            If oResponse IsNot Nothing Then

                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch ex As Exception

                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                    Try
                        oResponse = Nothing
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

            End If
        End Try


        If String.IsNullOrEmpty(sResults) Then Return Nothing

        sResults = sResults.Replace("odata.metadata", "MetaData")
        sResults = sResults.Replace("odata.type", "DataType")


        Dim oSerializer1 As New JavaScriptSerializer()

        ' Unlike most parses in this class, this Deserialize has no Try around it, so an
        ' unparseable reply throws out to the caller instead of returning Nothing.
        oLink = oSerializer1.Deserialize(Of cShareFileRequest)(sResults)


        Return oLink


    End Function

#End Region

#Region "iKHShare"

    Public Event GetAuthorisationKey As iKHShare.GetAuthorisationKeyEventHandler Implements iKHShare.GetAuthorisationKey

    Public Property Domain As String Implements iKHShare.Domain

    Public Property ProxyPort As Integer Implements iKHShare.ProxyPort

    Public Property ProxyServer As String Implements iKHShare.ProxyServer

    Public Property ProxyType As KHFileShareInterfaces.ProxyTypes Implements iKHShare.ProxyType

#End Region

#Region "Large File Upload"

    Public Event LargeFileUpload As iKHShare.LargeFileUploadEventHandler Implements iKHShare.LargeFileUpload

    ''' <summary>
    ''' Events can only be raised from inside their declaring class, so this public wrapper lets
    ''' other objects that hold this connection signal LargeFileUpload through it.
    ''' </summary>
    Public Sub RaiseLargeFileUpload(ByVal sFile As String, ByRef bContinue As Boolean)
        RaiseEvent LargeFileUpload(sFile, bContinue)
    End Sub

#End Region

    ''' <summary>
    ''' The registration happens before any property is set, so the shared reference can point at an
    ''' instance whose Hostname and credentials are still empty.
    ''' </summary>
    Public Sub New()
        ' Every new instance replaces the shared KHShare reference, so the last one
        ' constructed wins.
        KHCitrixShareFileConnection.KHShare = Me
    End Sub

End Class
