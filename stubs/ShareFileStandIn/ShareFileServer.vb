' STAND-IN: replaces the ShareFile REST API service (OAuth token endpoint and /sf/v3), which
' cannot be reached from these machines. It listens on 127.0.0.1, answers the CONNECT that a
' client's proxy setting sends for {host}.sf-api.com:443, speaks TLS inside the tunnel with the
' certificate made by make-certificates.sh, and serves the calls that KHFileShare makes on an
' in-memory store. One request a tunnel.

''' <summary>
''' One item of the store: a folder, or a file with its bytes.
''' </summary>
Public Class StandInItem
    Public Id As String
    Public Name As String
    Public Description As String
    Public IsFolder As Boolean
    Public ParentId As String
    Public Bytes As Byte()
    Public CreationDate As Date = Date.Now
End Class

Public Class ShareFileServer

    ''' <summary>
    ''' Made by make-certificates.sh, with the password below.
    ''' </summary>
    Public Shared CertificatePath As String = "/usr/local/share/sf-standin/standin.pfx"
    Private Const msCertificatePassword As String = "standin"

    ' The store, open to tests that must see what the server now holds. Lock on Items to change it.
    Public ReadOnly Items As New Dictionary(Of String, StandInItem)
    Public ReadOnly Users As New List(Of Dictionary(Of String, Object))
    Public ReadOnly Shares As New List(Of Dictionary(Of String, Object))
    Public ReadOnly AccessControls As New List(Of KeyValuePair(Of String, String))
    Public ReadOnly Tokens As New Dictionary(Of String, Date)
    Public TokenSeconds As Integer

    Private moAccount As Dictionary(Of String, Object)
    Private moUploads As New Dictionary(Of String, String)
    Private moCertificate As X509Certificate2
    Private moListener As TcpListener
    Private moSerializer As New JavaScriptSerializer()
    Private mnNextId As Integer = 0

    ''' <summary>
    ''' sAccountJSON holds Username, Password, ClientId, ClientSecret, TokenSeconds and Employees.
    ''' </summary>
    Public Sub New(ByVal sAccountJSON As String)
        moAccount = moSerializer.Deserialize(Of Dictionary(Of String, Object))(sAccountJSON)
        TokenSeconds = moAccount("TokenSeconds")
        Items.Add("allshared", New StandInItem With {.Id = "allshared", .Name = "Shared Folders", .IsFolder = True})
    End Sub

    Public ReadOnly Property Port() As Integer
        Get
            Return CType(moListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Starts listening on 127.0.0.1 at nPort (0 takes a free port).
    ''' </summary>
    Public Sub Start(ByVal nPort As Integer)
        moCertificate = New X509Certificate2(CertificatePath, msCertificatePassword)
        moListener = New TcpListener(IPAddress.Loopback, nPort)
        moListener.Start()
        Dim oThread As New Threading.Thread(AddressOf AcceptLoop)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    Public Sub [Stop]()
        moListener.Stop()
    End Sub

    Private Function NewId(ByVal sPrefix As String) As String
        SyncLock Items
            mnNextId += 1
            Return sPrefix & mnNextId.ToString("000000")
        End SyncLock
    End Function

    Private Sub AcceptLoop()
        Try
            Do
                Dim oClient As TcpClient = moListener.AcceptTcpClient()
                Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(oClient))
            Loop
        Catch ex As Exception
            ' the listener was stopped
        End Try
    End Sub

    Private Sub Serve(ByVal oClient As TcpClient)
        Try
            Using oClient
                Dim oNet As NetworkStream = oClient.GetStream()
                Dim sConnect As String = ReadLine(oNet)
                While ReadLine(oNet) <> String.Empty
                End While
                If Not sConnect.StartsWith("CONNECT ") Then Return
                WriteText(oNet, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                Using oSsl As New SslStream(oNet, False)
                    oSsl.AuthenticateAsServer(moCertificate)
                    ServeRequest(oSsl)
                End Using
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("ShareFile stand-in: " & ex.Message)
        End Try
    End Sub

    Private Sub ServeRequest(ByVal oStream As IO.Stream)
        Dim sParts As String() = ReadLine(oStream).Split(" "c)
        Dim oHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim sLine As String = ReadLine(oStream)
        While sLine <> String.Empty
            Dim nColon As Integer = sLine.IndexOf(":")
            oHeaders(sLine.Substring(0, nColon).Trim) = sLine.Substring(nColon + 1).Trim
            sLine = ReadLine(oStream)
        End While
        If oHeaders.ContainsKey("Expect") Then WriteText(oStream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)

        Dim oBody As Byte() = New Byte(CInt(If(oHeaders.ContainsKey("Content-Length"), oHeaders("Content-Length"), "0")) - 1) {}
        Dim nRead As Integer = 0
        While nRead < oBody.Length
            Dim n As Integer = oStream.Read(oBody, nRead, oBody.Length - nRead)
            If n = 0 Then Exit While
            nRead += n
        End While

        Dim oUri As New Uri("https://" & oHeaders("Host") & Regex.Replace(sParts(1), "^https://[^/]+", ""))
        Dim oReply As StandInReply
        Try
            oReply = Handle(sParts(0), oUri, oHeaders, oBody)
        Catch ex As Exception
            oReply = ErrorReply(400, ex.Message)
        End Try

        WriteText(oStream, "HTTP/1.1 " & oReply.Status & " " & CType(oReply.Status, HttpStatusCode).ToString & vbCrLf &
                  "Content-Type: " & oReply.ContentType & vbCrLf &
                  "Content-Length: " & oReply.Body.Length & vbCrLf &
                  "Connection: close" & vbCrLf & vbCrLf)
        oStream.Write(oReply.Body, 0, oReply.Body.Length)
        oStream.Flush()
    End Sub

    Private Function Handle(ByVal sMethod As String, ByVal oUri As Uri, ByVal oHeaders As Dictionary(Of String, String), ByVal oBody As Byte()) As StandInReply
        Dim sPath As String = Uri.UnescapeDataString(oUri.AbsolutePath)
        Dim oQuery As Specialized.NameValueCollection = HttpUtility.ParseQueryString(oUri.Query)
        Dim sBody As String = Text.Encoding.UTF8.GetString(oBody)

        If sMethod = "POST" AndAlso sPath = "/oauth/token" Then Return Token(HttpUtility.ParseQueryString(sBody))

        If sMethod = "POST" AndAlso sPath.StartsWith("/upload/") Then Return ReceiveUpload(sPath.Substring(8), oQuery("filename"), oBody)

        If Not sPath.StartsWith("/sf/v3/") Then Return ErrorReply(404, "No such path")
        Dim sToken As String = If(oHeaders.ContainsKey("Authorization"), oHeaders("Authorization"), String.Empty)
        SyncLock Items
            If Not sToken.StartsWith("Bearer ") OrElse Not Tokens.ContainsKey(sToken.Substring(7)) OrElse Tokens(sToken.Substring(7)) < Date.Now Then
                Return ErrorReply(401, "A valid Bearer token is required")
            End If
        End SyncLock

        Dim oJSON As Object = Nothing
        If sBody <> String.Empty Then oJSON = moSerializer.DeserializeObject(sBody)
        Dim sRoute As String = sMethod & " " & sPath.Substring(6)

        Select Case sRoute
            Case "POST /Items/AdvancedSearch"
                Return Search(oJSON("Query"))
            Case "POST /Users"
                Return CreateUser(oJSON)
            Case "POST /Shares", "POST /Shares/Request"
                Return CreateShare(oJSON, oUri)
            Case "GET /Accounts/Employees"
                Return JSONReply(200, New Dictionary(Of String, Object) From {{"odata.metadata", MetaData(oUri, "Contacts")}, {"value", moAccount("Employees")}})
        End Select

        Dim oMatch As Match = Regex.Match(sRoute, "^(\w+) /Items\(([^)]*)\)(/.*)?$")
        If Not oMatch.Success Then Return ErrorReply(404, "No such path")
        Dim sId As String = oMatch.Groups(2).Value
        Dim oItem As StandInItem = Nothing
        SyncLock Items
            If Not Items.TryGetValue(sId, oItem) Then Return ErrorReply(404, "Item not found: " & sId)
        End SyncLock

        Select Case oMatch.Groups(1).Value & " " & oMatch.Groups(3).Value
            Case "GET "
                Return JSONReply(200, ItemJSON(oItem, oUri, oQuery("$expand") = "Children"))
            ' Only Name is changed here, whereas the service's item update also accepts other
            ' fields, such as Description.
            Case "PATCH "
                oItem.Name = oJSON("Name")
                Return JSONReply(200, ItemJSON(oItem, oUri, False))
            Case "DELETE "
                DeleteItem(oItem)
                Return New StandInReply With {.Status = 204}
            Case "GET /Download"
                If oItem.IsFolder Then Return ErrorReply(400, "A folder has no content")
                Return New StandInReply With {.Status = 200, .ContentType = "application/octet-stream", .Body = oItem.Bytes}
            Case "POST /Folder"
                Dim oFolder As New StandInItem With {.Id = NewId("fo"), .Name = oJSON("Name"), .Description = oJSON("Description"), .IsFolder = True, .ParentId = sId}
                SyncLock Items
                    Items.Add(oFolder.Id, oFolder)
                End SyncLock
                Return JSONReply(200, ItemJSON(oFolder, oUri, False))
            Case "GET /Upload"
                Dim sUploadId As String = NewId("up")
                SyncLock Items
                    moUploads.Add(sUploadId, sId)
                End SyncLock
                Return JSONReply(200, New Dictionary(Of String, Object) From {{"Method", "Standard"}, {"ChunkUri", "https://" & oUri.Host & "/upload/" & sUploadId}})
            Case "POST /AccessControls/BulkSet"
                SyncLock Items
                    For Each oParam In oJSON("AccessControlParams")
                        AccessControls.Add(New KeyValuePair(Of String, String)(sId, oParam("AccessControl")("Principal")("Id")))
                    Next
                End SyncLock
                Return New StandInReply With {.Status = 204}
            Case "POST /WebAppLink"
                Return JSONReply(200, New Dictionary(Of String, Object) From {{"odata.metadata", MetaData(oUri, "Redirections")}, {"odata.type", "ShareFile.Api.Models.Redirection"},
                                                                            {"Uri", "https://" & oUri.Host.Split("."c)(0) & ".sharefile.com/home/shared/" & sId}})
        End Select
        Return ErrorReply(404, "No such path")
    End Function

    ''' <summary>
    ''' The OAuth password grant, checked against the account.
    ''' </summary>
    Private Function Token(ByVal oForm As Specialized.NameValueCollection) As StandInReply
        If oForm("grant_type") <> "password" OrElse oForm("username") <> moAccount("Username") OrElse oForm("password") <> moAccount("Password") OrElse
           oForm("client_id") <> moAccount("ClientId") OrElse oForm("client_secret") <> moAccount("ClientSecret") Then
            Return JSONReply(400, New Dictionary(Of String, Object) From {{"error", "invalid_grant"}, {"error_description", "The user name or password is wrong"}})
        End If
        Dim sToken As String = Guid.NewGuid.ToString("N")
        SyncLock Items
            Tokens.Add(sToken, Date.Now.AddSeconds(TokenSeconds))
        End SyncLock
        Return JSONReply(200, New Dictionary(Of String, Object) From {{"access_token", sToken}, {"token_type", "bearer"}, {"expires_in", TokenSeconds}})
    End Function

    ''' <summary>
    ''' Items of the given types under any of the given parents, at any depth, created at or
    ''' after CreateStartDate.
    ''' </summary>
    Private Function Search(ByVal oQuery As Object) As StandInReply
        Dim dStart As Date = Date.MinValue
        If Not String.IsNullOrEmpty(oQuery("CreateStartDate")) Then dStart = Date.Parse(oQuery("CreateStartDate"), Globalization.CultureInfo.InvariantCulture)
        Dim oTypes As New List(Of Object)(CType(oQuery("ItemTypes"), IEnumerable(Of Object)))
        Dim oParents As New List(Of Object)(CType(oQuery("ParentID"), IEnumerable(Of Object)))
        Dim oResults As New List(Of Object)
        SyncLock Items
            For Each oItem In Items.Values
                ' The SearchQuery text of the request is ignored here and only item type, ancestry
                ' and creation date filter the hits, unlike the service, where SearchQuery is the
                ' text searched for.
                If Not oTypes.Contains(If(oItem.IsFolder, "Folder", "File")) OrElse oItem.CreationDate < dStart Then Continue For
                Dim sAncestor As String = oItem.ParentId
                While sAncestor IsNot Nothing AndAlso Not oParents.Contains(sAncestor)
                    sAncestor = Items(sAncestor).ParentId
                End While
                If sAncestor Is Nothing Then Continue For
                oResults.Add(New Dictionary(Of String, Object) From {{"ItemID", oItem.Id}, {"ParentID", oItem.ParentId}, {"FileName", oItem.Name},
                                                                     {"ItemType", If(oItem.IsFolder, "Folder", "File")}, {"CreationDate", oItem.CreationDate.ToString("s")}})
            Next
        End SyncLock
        Return JSONReply(200, New Dictionary(Of String, Object) From {{"PartialResults", False}, {"Results", oResults}, {"TimedOut", False}})
    End Function

    Private Function ReceiveUpload(ByVal sUploadId As String, ByVal sFileName As String, ByVal oBytes As Byte()) As StandInReply
        Dim oFile As New StandInItem With {.Id = NewId("fi"), .Name = sFileName, .Bytes = oBytes}
        SyncLock Items
            If Not moUploads.TryGetValue(sUploadId, oFile.ParentId) Then Return ErrorReply(404, "Unknown upload")
            moUploads.Remove(sUploadId)
            Items.Add(oFile.Id, oFile)
        End SyncLock
        Dim oUploaded As New Dictionary(Of String, Object) From {{"uploadid", sUploadId}, {"parentid", oFile.ParentId}, {"id", oFile.Id}, {"filename", sFileName}, {"size", oBytes.Length}}
        Return JSONReply(200, New Dictionary(Of String, Object) From {{"error", False}, {"value", New Object() {oUploaded}}})
    End Function

    ''' <summary>
    ''' Creates a client user, or gives back the one with that e-mail address.
    ''' </summary>
    Private Function CreateUser(ByVal oJSON As Object) As StandInReply
        SyncLock Items
            Dim oUser As Dictionary(Of String, Object) = Users.Find(Function(u) u("Email") = oJSON("Email"))
            If oUser Is Nothing Then
                oUser = New Dictionary(Of String, Object) From {{"Id", NewId("us")}, {"Email", oJSON("Email")}, {"FirstName", oJSON("FirstName")}, {"LastName", oJSON("LastName")}}
                Users.Add(oUser)
            End If
            Return JSONReply(200, oUser)
        End SyncLock
    End Function

    ''' <summary>
    ''' A share of items to recipients (Shares), a request share on a parent folder (Shares with
    ''' ShareType Request), or a request mailed to addresses (Shares/Request).
    ''' </summary>
    Private Function CreateShare(ByVal oJSON As Object, ByVal oUri As Uri) As StandInReply
        Dim oShare As Dictionary(Of String, Object) = oJSON
        Dim sItemIds As New List(Of String)
        If oShare.ContainsKey("Items") Then
            For Each oItem In oShare("Items")
                sItemIds.Add(oItem("Id"))
            Next
        ElseIf oShare.ContainsKey("Parent") Then
            sItemIds.Add(oShare("Parent")("Id"))
        Else
            sItemIds.Add(oShare("FolderId"))
            oShare("ShareType") = "Request"
        End If
        SyncLock Items
            For Each sItemId In sItemIds
                If Not Items.ContainsKey(sItemId) Then Return ErrorReply(404, "Item not found: " & sItemId)
            Next
            oShare("Id") = NewId("s")
            oShare("Uri") = "https://" & oUri.Host.Split("."c)(0) & ".sharefile.com/d-" & oShare("Id")
            oShare("odata.metadata") = MetaData(oUri, "Shares")
            Shares.Add(oShare)
        End SyncLock
        Return JSONReply(200, oShare)
    End Function

    Private Sub DeleteItem(ByVal oItem As StandInItem)
        SyncLock Items
            Items.Remove(oItem.Id)
            For Each oChild In Items.Values.Where(Function(i) i.ParentId = oItem.Id).ToList
                DeleteItem(oChild)
            Next
        End SyncLock
    End Sub

    Private Function ItemJSON(ByVal oItem As StandInItem, ByVal oUri As Uri, ByVal bWithChildren As Boolean) As Dictionary(Of String, Object)
        Dim sType As String = If(oItem.IsFolder, "Folder", "File")
        Dim oJSON As New Dictionary(Of String, Object) From {
            {"odata.metadata", MetaData(oUri, "Items/ShareFile.Api.Models." & sType & "@Element")}, {"odata.type", "ShareFile.Api.Models." & sType},
            {"Id", oItem.Id}, {"StreamID", oItem.Id}, {"Name", oItem.Name}, {"FileName", oItem.Name}, {"Description", oItem.Description},
            {"CreationDate", oItem.CreationDate.ToString("s")}, {"FileSizeBytes", If(oItem.Bytes Is Nothing, 0, oItem.Bytes.Length)}}
        If oItem.ParentId IsNot Nothing Then oJSON("Parent") = New Dictionary(Of String, Object) From {{"Id", oItem.ParentId}}
        If bWithChildren Then
            SyncLock Items
                oJSON("Children") = Items.Values.Where(Function(i) i.ParentId = oItem.Id).Select(Function(i) ItemJSON(i, oUri, False)).ToList
            End SyncLock
        End If
        Return oJSON
    End Function

    Private Shared Function MetaData(ByVal oUri As Uri, ByVal sEntity As String) As String
        Return "https://" & oUri.Host & "/sf/v3/$metadata#" & sEntity
    End Function

    Private Function JSONReply(ByVal nStatus As Integer, ByVal oJSON As Object) As StandInReply
        Return New StandInReply With {.Status = nStatus, .Body = Text.Encoding.UTF8.GetBytes(moSerializer.Serialize(oJSON))}
    End Function

    Private Function ErrorReply(ByVal nStatus As Integer, ByVal sMessage As String) As StandInReply
        Return JSONReply(nStatus, New Dictionary(Of String, Object) From {{"code", CType(nStatus, HttpStatusCode).ToString}, {"message", New Dictionary(Of String, Object) From {{"lang", "en-US"}, {"value", sMessage}}}})
    End Function

    Private Shared Function ReadLine(ByVal oStream As IO.Stream) As String
        Dim oLine As New Text.StringBuilder
        Do
            Dim n As Integer = oStream.ReadByte()
            If n < 0 OrElse n = 10 Then Exit Do
            If n <> 13 Then oLine.Append(ChrW(n))
        Loop
        Return oLine.ToString
    End Function

    Private Shared Sub WriteText(ByVal oStream As IO.Stream, ByVal sText As String)
        Dim oBytes As Byte() = Text.Encoding.ASCII.GetBytes(sText)
        oStream.Write(oBytes, 0, oBytes.Length)
        oStream.Flush()
    End Sub

End Class

Public Class StandInReply
    Public Status As Integer
    Public ContentType As String = "application/json; charset=utf-8"
    Public Body As Byte() = New Byte() {}
End Class
