''' <summary>
''' The classes of one sync iteration, joined as MyMain joins them, on a database made from
''' KHFSSync.sql and on the ShareFile stand-in.
''' </summary>
Public Class KHFSSyncTests
    Implements IDisposable

    ''' <summary>
    ''' Folder ids made in the constructor. xUnit builds a new instance for each test, so each test
    ''' gets fresh folders and a fresh database file.
    ''' </summary>
    Private msRootFolder, msCollabFolder, msMatterFolder, msSecondRoot As String

    ''' <summary>
    ''' Builds Main root, Collaboration and a matter folder holding contract.txt, plus a separate
    ''' Second root. It then fills an empty database with the schema and with rows that refer to
    ''' those ids.
    ''' </summary>
    Public Sub New()
        Dim oShare As iKHShare = Connect("setup")
        oShare.Login()
        msRootFolder = CType(oShare.CreateFolder("allshared", "Main root", ""), cShareFileFolder).Id
        msCollabFolder = CType(oShare.CreateFolder(msRootFolder, "Collaboration", ""), cShareFileFolder).Id
        msMatterFolder = CType(oShare.CreateFolder(msCollabFolder, "M001 Smith purchase", ""), cShareFileFolder).Id
        msSecondRoot = CType(oShare.CreateFolder("allshared", "Second root", ""), cShareFileFolder).Id
        oShare.UploadFile(msMatterFolder, TempFile("contract.txt", "contract"), "", "")

        ' ReConnect must return True before the script and the inserts can run on the new file.
        Dim sDatabase As String = TempFile("practice.db", "")
        KHFSSync.Globals.GetKHSyncServiceRegistryKey.SetValue("ConnectionString", "Data Source=" & sDatabase)
        Assert.True(KHFSSync.Globals.ReConnect())
        DBCode.FillDataSetFromSQLStatement(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "KHFSSync.sql")))
        ' Parameters bind by position. Server 2 reuses @p2 to @p4 (credentials and port), takes
        ' @p5 as its root and gets NULL for its collaboration folder.
        DBCode.FillDataSetFromSQLStatement("INSERT INTO [dbo].[FileSharingServers] VALUES (1, 'Main server', 10, @p0, @p1, 'practice', @p2, @p3, 'tests', 'secret', 1, '127.0.0.1', @p4), " &
                                           "(2, 'Second server', 20, @p5, NULL, 'practice', @p2, @p3, 'tests', 'secret', 1, '127.0.0.1', @p4)",
                                           msRootFolder, msCollabFolder, Username, Password, Server.Port, msSecondRoot)
        ' Only M001 is mapped to a folder. M002 differs from it in its last column, 1 against 0.
        DBCode.FillDataSetFromSQLStatement("INSERT INTO [dbo].[Clients] VALUES ('C01', 'Smith & Co'), ('C02', 'Jones'); " &
                                           "INSERT INTO [dbo].[Matters] VALUES ('M001', 'Smith purchase', 'C01', 0), ('M002', 'Jones lease', 'C02', 1); " &
                                           "INSERT INTO [dbo].[FileSharingMatterFolders] VALUES (1, @p0, 'M001')", msMatterFolder)
        ' FileShareHandler.FileShares outlives each test, so any main-server entry left by an
        ' earlier test is dropped here.
        FileShareHandler.FileShares.Remove("Main server")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        KHFSSync.Globals.Disconnect()
    End Sub

    <Fact>
    Public Sub CheckFileSharingLogonsRegistersALoggedOnServer()
        Dim oServer As FileShareRootFolder = FileShareRootFolder.GetFileShareServer(1)
        ' Server 1 must end up registered with a live connection. Server 2 is never checked, so it
        ' must stay absent.
        FileSharingGlobals.CheckFileSharingLogons(oServer.ServerDocFolderID)
        Assert.False(FileShareHandler.FileShares(oServer.ServerName).FileShareConnection.Expired)
        Assert.False(FileShareHandler.FileShares.ContainsKey("Second server"))
    End Sub

    <Fact>
    Public Sub TheServersStatementPicksCollabFolderElseRootFolder()
        ' ISNULL prefers CollabFolder. Server 2 has NULL there, so it falls back to msSecondRoot.
        Dim ds As DataSet = DBCode.FillDataSetFromSQLStatement("SELECT [FSS].[id], ISNULL([FSS].[CollabFolder], [FSS].[RootFolder]) AS [Folder] FROM [dbo].[FileSharingServers] [FSS]")
        Dim oFolders = ds.Tables(0).Rows.Cast(Of DataRow).ToDictionary(Function(r) CInt(r("id")), Function(r) CStr(r("Folder")))
        Assert.Equal(msCollabFolder, oFolders(1))
        Assert.Equal(msSecondRoot, oFolders(2))
    End Sub

    <Fact>
    Public Sub RecentFilesAreMappedToTheirMatters()
        Dim oServer As FileShareRootFolder = FileShareRootFolder.GetFileShareServer(1)
        FileSharingGlobals.CheckFileSharingLogons(oServer.ServerDocFolderID)
        Dim oFolder As iKHShareFolder = FileShareHandler.FileShares(oServer.ServerName).FileShareConnection.GetFolder(msCollabFolder)
        ' Thirty hours back catches contract.txt from the constructor, the only file below the
        ' collaboration folder.
        Dim oResult As iKHSearchResult = Assert.Single(oFolder.KHRecentFiles(DateAdd(DateInterval.Hour, -30, Date.Now)).KHResults)

        ' The file's parent, msMatterFolder, is mapped to M001, which the statement joins to its
        ' matter and client details.
        Dim dtr As DataRow = DBCode.FillDataSetFromSQLStatement(ResCode.GetSQLStatement("GetMatterForRecentlyAccessedShareFolder", oServer.ServerID.ToString, oResult.KHFile.KHParentId)).Tables(0).Rows(0)
        Assert.Equal({"M001", "Smith purchase", "C01", "Smith & Co"}, {dtr("MatterCode"), dtr("MatterDescription"), dtr("ClientCode"), dtr("ClientName")})
        ' An unmapped id that contains an apostrophe must yield no rows rather than an error.
        Assert.Empty(DBCode.FillDataSetFromSQLStatement(ResCode.GetSQLStatement("GetMatterForRecentlyAccessedShareFolder", "1", "O'Brien")).Tables(0).Rows)
    End Sub

    <Fact>
    Public Sub MattersFlaggedForRefreshAreSynchronised()
        ' The output checked below shows that this single row is M002, the matter inserted with 1
        ' in its last column.
        Dim dtr As DataRow = Assert.Single(DBCode.FillDataSetFromSQLStatement(ResCode.GetSQLStatement("GetFSSMattersToRefresh")).Tables(0).Rows.Cast(Of DataRow))
        Dim oOut As New IO.StringWriter
        ' Console output is captured and put back in Finally, so a throwing call cannot leave
        ' later tests writing to oOut.
        Dim oConsole As IO.TextWriter = Console.Out
        Console.SetOut(oOut)
        Try
            FileSharingGlobals.SynchronizeFolderShares(dtr("MATTER"), dtr("MATTERDESCRIPTION"), dtr("CLIENTCODE"), dtr("CLIENTNAME"))
        Finally
            Console.SetOut(oConsole)
        End Try
        Assert.Equal("SynchronizeFolderShares: matter M002 (Jones lease) of client C02 (Jones)", oOut.ToString.Trim)
    End Sub

    <Fact>
    Public Sub ReConnectFailsOnADatabaseThatCannotOpenAndTheFailureIsLogged()
        ' A folder that does not exist makes the database impossible to open, and ReConnect then
        ' returns False instead of throwing.
        KHFSSync.Globals.GetKHSyncServiceRegistryKey.SetValue("ConnectionString", "Data Source=/no/such/folder/practice.db")
        Assert.False(KHFSSync.Globals.ReConnect())

        Dim sLog As String = IO.Path.GetDirectoryName(TempFile("log", ""))
        ' The value local: followed by a folder sends event log entries to files under sLog.
        ' Clearing it in Finally restores the default for later code.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & sLog)
        Try
            KHFSSync.Globals.WriteEventLogEntry("Database connection failed", EventLogEntryType.Error)
        Finally
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
        End Try
        ' Entries may sit in subfolders, so every file beneath sLog is searched.
        Assert.Contains(IO.Directory.GetFiles(sLog, "*", IO.SearchOption.AllDirectories), Function(f) IO.File.ReadAllText(f).Contains("Database connection failed"))
    End Sub

End Class
