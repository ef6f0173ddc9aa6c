' The library's example: one round trip through iKHShare against a ShareFile server reached
' through an HTTP proxy on this machine (the stand-in in stubs/ShareFileStandIn).
' Usage: mono KHFileShareExample.exe FILE PROXYPORT [USERNAME PASSWORD CLIENTID CLIENTSECRET]
Module Program

    Sub Main(ByVal args As String())
        Dim sFile As String = IO.Path.GetFullPath(args(0))
        ' Six or more arguments supply the user name, password, client id and secret from
        ' arguments three to six. With fewer arguments, for example only FILE and PROXYPORT, or
        ' four arguments, the built-in account is used and any extra arguments are ignored.
        Dim sAccount As String() = If(args.Length >= 6, args.Skip(2).ToArray, {"sync@practice.example", "standin-password", "standin-client", "standin-secret"})

        Dim oFileShare As New FileShare("practice", sAccount(0), sAccount(1), sAccount(2), sAccount(3))
        ' The proxy settings go on the connection before Login, because FileShareHandler.SetProxy
        ' reads them from the share each time it prepares a request.
        oFileShare.FileShareConnection.ProxyType = KHFileShareInterfaces.ProxyTypes.Http
        oFileShare.FileShareConnection.ProxyServer = "127.0.0.1"
        oFileShare.FileShareConnection.ProxyPort = CInt(args(1))
        ' The share is registered under a server name and then read back, which is how callers
        ' reach it. Assigning through the indexer replaces any share already held under that name.
        FileShareHandler.FileShares("Example server") = oFileShare
        Dim oShare As iKHShare = FileShareHandler.FileShares("Example server").FileShareConnection

        Dim bLoggedOn As Boolean = oShare.Login()
        Console.WriteLine("Login: " & bLoggedOn)
        If Not bLoggedOn Then Return
        ' The timestamp in the name gives each run a distinct folder, provided runs are at least a
        ' second apart.
        Dim oFolder As cShareFileFolder = oShare.CreateFolder(CType(oShare.SharingRootFolder, cShareFileFolder).Id, "Example " & Date.Now.ToString("yyyyMMdd HHmmss"), "Made by the example")
        Console.WriteLine("CreateFolder: " & oFolder.Name & " (" & oFolder.Id & ")")

        Dim oUploaded As List(Of iKHShareFile) = oShare.UploadFile(oFolder.Id, sFile, IO.Path.GetFileName(sFile), "Uploaded by the example")
        For Each oFile As cShareFileChild In oUploaded
            Console.WriteLine("UploadFile: " & oFile.Name & " (" & oFile.Id & ") in " & oFile.KHParentId)
        Next

        ' The search runs on the new folder and covers items created within the last hour. Each
        ' hit's KHFile is a new cShareFileChild built from that hit's own id, name and parent.
        For Each oResult In oFolder.KHRecentFiles(Date.Now.AddHours(-1)).KHResults
            Dim oFound As cShareFileChild = oResult.KHFile
            Console.WriteLine("KHRecentFiles: " & oFound.Name & " (" & oFound.Id & ") in " & oFound.KHParentId)
            Dim sDownloadedTo As String = String.Empty
            ' Each download gets its own GUID-named temporary folder, so two hits with the same
            ' name cannot overwrite each other.
            Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"))
            IO.Directory.CreateDirectory(sFolder)
            Console.WriteLine("DownloadFile: " & oShare.DownloadFile(oFound.Id, sFolder, oFound.Name, sDownloadedTo) & " " & sDownloadedTo &
                              " (" & New IO.FileInfo(sDownloadedTo).Length & " bytes)")
        Next
    End Sub

End Module
