''' <summary>
''' Checks the operations of the ShareFile connection against the one local ShareFileServer,
''' comparing returned objects with what the server stores in Items, Shares, Users and
''' AccessControls. Each test gets a connection from Connect or LoggedOn and works in its own folder
''' under "allshared", made by NewFolder or UploadedFile, because the server and its data persist
''' for the whole run. Failures come from pointing ProxyPort at ClosedPort or CutOffPort; the
''' connection reports them as Nothing, False or an empty string instead of throwing.
''' </summary>
Public Class KHFileShareTests

    ''' <summary>
    ''' The description argument is never checked. The result is whatever CreateFolder gives back,
    ''' which is Nothing when the parent is unknown.
    ''' </summary>
    Private Function NewFolder(ByVal oShare As iKHShare, ByVal sParentId As String, ByVal sName As String) As cShareFileFolder
        Return oShare.CreateFolder(sParentId, sName, "made by a test")
    End Function

    <Fact>
    Public Sub ErrorPathsNeedNoServer()
        ' Nothing listens on a closed port, so every request fails. Each call must answer with
        ' Nothing, False, True for Expired or an empty string rather than an exception.
        Dim oShare As iKHShare = Connect("offline", nPort:=ClosedPort())
        Assert.Null(oShare.GetFile(""))
        Assert.False(oShare.DeleteFile(""))
        Assert.Null(oShare.CreateFolder("", "Matter", ""))
        Assert.False(oShare.Login())
        Assert.True(oShare.Expired)
        Assert.Equal(String.Empty, oShare.KHFolderPermissionsURL("allshared"))
    End Sub

    <Fact>
    Public Sub LoginExpiredLogout()
        Dim oShare As iKHShare = Connect("server")
        Assert.True(oShare.Login())
        Assert.False(oShare.Expired)
        oShare.Logout()
        Assert.True(oShare.Expired)
        ' A fresh connection under the same name with a wrong password must fail to log in.
        Assert.False(Connect("server", "wrong password").Login())
    End Sub

    <Fact>
    Public Sub AnExpiredTokenIsReplacedAndAValidOneKept()
        Dim oShare As iKHShare = Connect("server")
        ' The server keeps every token it issues, so growth is measured from this baseline.
        Dim nTokens As Integer = Server.Tokens.Count
        ' With zero lifetime a token is expired on arrival. Login still succeeds and Expired is
        ' True, and the second Login fetches another token, so the count rises by 2.
        Server.TokenSeconds = 0
        Try
            Assert.True(oShare.Login())
            Assert.True(oShare.Expired)
            Assert.True(oShare.Login())
            Assert.Equal(nTokens + 2, Server.Tokens.Count)
        Finally
            ' The setting lives on the shared server, so it is restored in Finally for every later
            ' test.
            Server.TokenSeconds = 3600
        End Try
        ' At 3600 seconds the first Login fetches a token and the second keeps it, which makes the
        ' total the baseline plus 3.
        Assert.True(oShare.Login())
        Assert.True(oShare.Login())
        Assert.Equal(nTokens + 3, Server.Tokens.Count)
    End Sub

    <Fact>
    Public Sub GetFolderAndTheSharingRoot()
        Dim oShare As iKHShare = LoggedOn()
        Assert.Equal("Shared Folders", CType(oShare.SharingRootFolder(), cShareFileFolder).Name)
        Dim oFolder As cShareFileFolder = NewFolder(oShare, "allshared", "Get me")
        Assert.Equal("Get me", CType(oShare.GetFolder(oFolder.Id), cShareFileFolder).Name)
        Assert.Null(oShare.GetFolder("no-such-id"))
    End Sub

    <Fact>
    Public Sub CreateFolderUnderTheRoot()
        Dim oShare As iKHShare = LoggedOn()
        Dim oFolder As cShareFileFolder = NewFolder(oShare, "allshared", "M0001 Smith")
        Assert.Equal("M0001 Smith", oFolder.Name)
        Assert.Equal("allshared", Server.Items(oFolder.Id).ParentId)
        Assert.Null(oShare.CreateFolder("no-such-id", "Lost", ""))
    End Sub

    ''' <summary>
    ''' Each call makes its own "Files" folder, so files from different tests never share a folder.
    ''' The first item UploadFile returns is the uploaded file.
    ''' </summary>
    Private Function UploadedFile(ByVal oShare As iKHShare, ByVal sName As String) As cShareFileChild
        Dim oFolder As cShareFileFolder = NewFolder(oShare, "allshared", "Files")
        Return oShare.UploadFile(oFolder.Id, TempFile(sName, "Dear client"), "", "")(0)
    End Function

    <Fact>
    Public Sub UploadFileStoresItInTheFolder()
        Dim oShare As iKHShare = LoggedOn()
        Dim oFolder As cShareFileFolder = NewFolder(oShare, "allshared", "Uploads")
        Dim oFile As cShareFileChild = Assert.Single(oShare.UploadFile(oFolder.Id, TempFile("letter.txt", "Dear client"), "Letter", "First letter"))
        Assert.Equal("letter.txt", oFile.Name)
        Assert.Equal(oFolder.Id, oFile.KHParentId)
        Assert.Equal("Dear client", Text.Encoding.UTF8.GetString(Server.Items(oFile.Id).Bytes))
    End Sub

    <Fact>
    Public Sub GetFileByItsId()
        Dim oShare As iKHShare = LoggedOn()
        Dim oFile As cShareFileChild = UploadedFile(oShare, "get.txt")
        Assert.Equal("get.txt", CType(oShare.GetFile(oFile.Id), cShareFileChild).Name)
        Assert.Null(oShare.GetFile("no-such-id"))
    End Sub

    <Fact>
    Public Sub DownloadFileToAFolder()
        Dim oShare As iKHShare = LoggedOn()
        Dim oFile As cShareFileChild = UploadedFile(oShare, "download.txt")
        ' Only the fresh folder that TempFile made is used; the download lands as copy.txt beside
        ' other.txt.
        Dim sFolder As String = IO.Path.GetDirectoryName(TempFile("other.txt", ""))
        Dim sPath As String = Nothing
        Assert.True(oShare.DownloadFile(oFile.Id, sFolder, "copy.txt", sPath))
        Assert.Equal(IO.Path.Combine(sFolder, "copy.txt"), sPath)
        Assert.Equal("Dear client", IO.File.ReadAllText(sPath))
    End Sub

    <Fact>
    Public Sub RenameFileGivesTheRenamedFile()
        Dim oShare As iKHShare = LoggedOn()
        Dim oFile As cShareFileChild = UploadedFile(oShare, "draft.txt")
        Assert.Equal("final.txt", oShare.RenameFile(oFile, "final.txt").Name)
        Assert.Equal("final.txt", Server.Items(oFile.Id).Name)
    End Sub

    <Fact>
    Public Sub DeleteFileOnceOnly()
        Dim oShare As iKHShare = LoggedOn()
        Dim oFile As cShareFileChild = UploadedFile(oShare, "delete.txt")
        Assert.True(oShare.DeleteFile(oFile.Id))
        Assert.Null(oShare.GetFile(oFile.Id))
        Assert.False(oShare.DeleteFile(oFile.Id))
    End Sub

    <Fact>
    Public Sub EveryRequestGoesThroughTheConnectionsProxy()
        Dim oShare As iKHShare = LoggedOn()
        ' With the proxy on a dead port the request fails, which shows that requests follow the
        ' proxy setting. Putting back the server's port makes them work again.
        oShare.ProxyPort = ClosedPort()
        Assert.Null(oShare.SharingRootFolder())
        oShare.ProxyPort = Server.Port
        Assert.NotNull(oShare.SharingRootFolder())
    End Sub

    <Fact>
    Public Sub AFailedDownloadReportsFalseAndKeepsAFileAlreadyAtThePath()
        Dim oShare As iKHShare = LoggedOn()
        Dim oFile As cShareFileChild = UploadedFile(oShare, "new.txt")
        Dim sExisting As String = TempFile("old.txt", "old")
        Dim sFolder As String = IO.Path.GetDirectoryName(sExisting)
        Dim sPath As String = Nothing
        ' old.txt already exists in that folder, so the download fails, sPath becomes an empty
        ' string and the existing content stays.
        Assert.False(oShare.DownloadFile(oFile.Id, sFolder, "old.txt", sPath))
        Assert.Equal(String.Empty, sPath)
        Assert.Equal("old", IO.File.ReadAllText(sExisting))
        Assert.False(oShare.DownloadFile("no-such-id", sFolder, "none.txt", sPath))

        ' 1024 * 1024 - 1 is the array's upper bound, so it holds 1,048,576 zero bytes.
        Dim sLarge As String = TempFile("large.bin", "")
        IO.File.WriteAllBytes(sLarge, New Byte(1024 * 1024 - 1) {})
        Dim oLarge As cShareFileChild = oShare.UploadFile(oFile.KHParentId, sLarge, "", "")(0)
        ' This proxy passes only the first 65,536 bytes of the reply, cutting the download short,
        ' and no partial cut.bin may remain.
        oShare.ProxyPort = CutOffPort(64 * 1024)
        Assert.False(oShare.DownloadFile(oLarge.Id, sFolder, "cut.bin", sPath))
        Assert.False(IO.File.Exists(IO.Path.Combine(sFolder, "cut.bin")))
    End Sub

    <Fact>
    Public Sub ALargeUploadCanBeStopped()
        Dim oShare As iKHShare = LoggedOn()
        Dim oFolder As cShareFileFolder = NewFolder(oShare, "allshared", "Large")
        Dim sPath As String = TempFile("large.bin", "")
        Using oStream As New IO.FileStream(sPath, IO.FileMode.Open)
            ' 11 * 1024 * 1024 = 11,534,336 bytes, enough for UploadFile to raise LargeFileUpload
            ' with the file's path.
            oStream.SetLength(11 * 1024 * 1024)
        End Using
        Dim sAsked As String = Nothing
        ' Setting bContinue to False refuses the upload, so UploadFile returns Nothing and nothing
        ' lands in the folder.
        AddHandler oShare.LargeFileUpload, Sub(sFile As String, ByRef bContinue As Boolean)
                                               sAsked = sFile
                                               bContinue = False
                                           End Sub
        Assert.Null(oShare.UploadFile(oFolder.Id, sPath, "", ""))
        Assert.Equal(sPath, sAsked)
        Assert.DoesNotContain(Server.Items.Values, Function(i) i.ParentId = oFolder.Id)
    End Sub

    <Fact>
    Public Sub RecentFilesAtAnyDepthFromTheCutOff()
        Dim oShare As iKHShare = LoggedOn()
        Dim oFolder As cShareFileFolder = NewFolder(oShare, "allshared", "Collaboration")
        Dim oMatter As cShareFileFolder = NewFolder(oShare, oFolder.Id, "M0002")
        oShare.UploadFile(oMatter.Id, TempFile("recent.txt", "recent"), "", "")

        ' Asked on Collaboration, the search still finds recent.txt one level down in M0002. A
        ' cut-off five minutes in the future finds nothing.
        Dim oResults = oShare.GetFolder(oFolder.Id).KHRecentFiles(Date.Now.AddHours(-30)).KHResults
        Assert.Equal(oMatter.Id, Assert.Single(oResults).KHFile.KHParentId)
        Assert.Empty(oFolder.KHRecentFiles(Date.Now.AddMinutes(5)).KHResults)
    End Sub

    <Fact>
    Public Sub DoShareGrantsConfirmedEnabledEmployees()
        Dim oShare As iKHShare = LoggedOn()
        Dim oFolder As cShareFileFolder = NewFolder(oShare, "allshared", "Staff")
        oShare.ProxyPort = ClosedPort()
        ' With a dead proxy, DoShare gives Nothing instead of False.
        Assert.Null(oShare.DoShare(oFolder.Id, "Staff"))
        oShare.ProxyPort = Server.Port
        Assert.True(oShare.DoShare(oFolder.Id, "Staff"))
        ' Of the server's three employees only em1 is confirmed and not disabled, so it alone gets
        ' an access control on the folder.
        Assert.Equal({"em1"}, Server.AccessControls.Where(Function(a) a.Key = oFolder.Id).Select(Function(a) a.Value))
    End Sub

    <Fact>
    Public Sub ShareCreateLinkMakesAUserForEachRecipient()
        Dim oShare As iKHShare = LoggedOn()
        Dim oFolder As cShareFileFolder = NewFolder(oShare, "allshared", "Linked")
        Dim oRecipients As New List(Of FileShareRecipient) From {
            New FileShareRecipient With {.Email = "ann@client.example", .FirstName = "Ann", .LastName = "Client"},
            New FileShareRecipient With {.Email = "bob@client.example", .FirstName = "Bob", .LastName = "Client"}}
        Dim sUri As String = oShare.ShareCreateLink(oFolder.Id, oRecipients)
        ' The returned Uri identifies the stored share, whose first item must be the folder.
        Dim oStored = Server.Shares.Single(Function(s) s("Uri") = sUri)
        Assert.Equal(oFolder.Id, oStored("Items")(0)("Id"))
        Dim oUserIds = Server.Users.Where(Function(u) u("Email").ToString.EndsWith("@client.example")).Select(Function(u) u("Id"))
        ' Each recipient becomes a server user, and the share's recipients must be those users'
        ' ids in the same order.
        Assert.Equal(oUserIds, CType(oStored("Recipients"), IEnumerable(Of Object)).Select(Function(r) r("User")("Id")))
    End Sub

    <Fact>
    Public Sub ShareRequestWithAndWithoutMail()
        Dim oShare As iKHShare = LoggedOn()
        Dim oFolder As cShareFileFolder = NewFolder(oShare, "allshared", "Requests")
        ' Of the three addresses only the well-formed one is kept; "not an address" and the empty
        ' string are dropped.
        Dim oMailed As cShareFileRequest = oShare.ShareRequest(True, oFolder.Id, "Please upload", "Body", New List(Of String) From {"ann@client.example", "not an address", ""})
        Assert.Equal({"ann@client.example"}, Server.Shares.Single(Function(s) s("Id") = oMailed.Id)("Emails"))

        ' Without mail, the request is still stored as a Request share under the folder and comes
        ' back with a Uri.
        Dim oLink As cShareFileRequest = oShare.ShareRequest(False, oFolder.Id, "Upload here", "", New List(Of String))
        Dim oStored = Server.Shares.Single(Function(s) s("Id") = oLink.Id)
        Assert.Equal("Request", oStored("ShareType"))
        Assert.Equal(oFolder.Id, oStored("Parent")("Id"))
        Assert.False(String.IsNullOrEmpty(oLink.Uri))
    End Sub

    <Fact>
    Public Sub FolderLinks()
        Dim oShare As iKHShare = LoggedOn()
        Dim oFolder As cShareFileFolder = NewFolder(oShare, "allshared", "Web")
        ' The access URL is built from the account name "practice" given in Connect, the path
        ' /home/shared/ and the folder id; the permissions URL stays empty even for an existing
        ' folder.
        Assert.Equal("https://practice.sharefile.com/home/shared/" & oFolder.Id, oShare.KHFolderAccessURL(oFolder.Id))
        Assert.Equal(String.Empty, oShare.KHFolderPermissionsURL(oFolder.Id))
    End Sub

End Class
