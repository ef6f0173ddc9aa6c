Imports KeyhouseData
Imports KHIConnectionIntegration
Imports KHIManageIntegration
Imports PhoenixBS.Helper
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class Application

    Friend Shared bRunningInService As Boolean
    Public Shared mbDebugMode As Boolean = False


    Public Sub MyMain()
        Dim sArgs As String() = Environment.GetCommandLineArgs()
        For Each item As String In sArgs
            ' Any command line argument equal to /install, ignoring case, registers the service
            ' and ends the run before any registry or database work.
            If item.ToLower = "/install" Then
                InstallThis()
                Return
            End If
        Next

        Dim oServiceRegKey As Microsoft.Win32.RegistryKey = Nothing
        ' If the key cannot be opened the failure is ignored and debug mode stays off.
        Try
            oServiceRegKey = Globals.GetKHSyncServiceRegistryKey
        Catch ex As Exception

        End Try

        Dim sDebugMode As String = String.Empty
        Try
            If oServiceRegKey IsNot Nothing Then
                sDebugMode = oServiceRegKey.GetValue("DebugMode", String.Empty)
                ' A missing value is created as "False" so it appears in the registry ready to be
                ' edited. Only the exact string "True" turns debug mode on.
                If sDebugMode = String.Empty Then
                    oServiceRegKey.SetValue("DebugMode", "False", Microsoft.Win32.RegistryValueKind.String)
                    sDebugMode = "False"
                End If
            End If
        Catch
        End Try

        If sDebugMode = "True" Then
            mbDebugMode = True
        Else
            mbDebugMode = False
        End If

        Dim nServiceSessionId As Integer = 0

        Dim oSessions As Process() = Process.GetProcessesByName("KHFSSyncService")
        If oSessions IsNot Nothing AndAlso oSessions.Count > 0 Then
            nServiceSessionId = oSessions(0).SessionId
        End If

        Dim nMySessionId As Integer = Process.GetCurrentProcess.SessionId
        ' A process counts as running in the service when it shares a session with the first
        ' KHFSSyncService process found. With no such process the id stays 0, so a process in
        ' session 0 is also treated as the service.
        If nMySessionId = nServiceSessionId Then
            bRunningInService = True
        End If

        ' The start of an iteration is logged only when both conditions hold, so normal service
        ' runs leave no entry.
        If bRunningInService = True AndAlso mbDebugMode = True Then
            Globals.WriteEventLogEntry("Iteration started", EventLogEntryType.Information)
        End If


        If Globals.ReConnect() Then
            ' OK for a full sync
            ' First get all matters from all file server share folders.
            ' To do so, sync recently created files!

            ' Select from Matters 
            Dim SQLStm As String
            Dim ds As DataSet = Nothing
            Dim dtr As DataRow

            Dim MatterList As New Dictionary(Of String, MatterToSync)

            ' The collaboration folder is used when set. RootFolder is the fallback when
            ' CollabFolder is NULL.
            SQLStm = "SELECT [FSS].[id], ISNULL([FSS].[CollabFolder], [FSS].[RootFolder]) AS [Folder] FROM [dbo].[FileSharingServers] [FSS]"
            Try
                ds = DBCode.FillDataSetFromSQLStatement(SQLStm)
            Catch ex As Exception
                Globals.WriteEventLogError("GetFileServerFolders", ex)

            End Try

            If ds IsNot Nothing Then
                If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                    For Each dtr In ds.Tables(0).Rows
                        ' A DBNull here, or a failure reaching the share, is logged and the loop
                        ' goes on with the next server.
                        Try
                        Dim FsServerID As Integer = dtr("id")
                        Dim FolderName As String = dtr("Folder")
                        ' Select the matters for which recently have been created files.
                        Dim oFssr As FileShareRootFolder = FileShareRootFolder.GetFileShareServer(FsServerID)
                        FileSharingGlobals.CheckFileSharingLogons(oFssr.ServerDocFolderID)
                        Dim oFileShare As KHFileShare.FileShare = KHFileShare.FileShareHandler.FileShares(oFssr.ServerName)
                        Dim oKHFileShareConnection As KHFileShare.iKHShare = oFileShare.FileShareConnection
                        Dim MainCollabFolder As KHFileShare.iKHShareFolder = oKHFileShareConnection.GetFolder(FolderName)
                        ' The window is a fixed 30 hours back from now. A run at 12:00 looks back
                        ' to 06:00 the previous day, so runs closer than 30 hours apart see the
                        ' same files again. The MatterCode key below removes the repeats.
                        Dim LastSyncDate As DateTime = DateAdd(DateInterval.Hour, -30, System.DateTime.Now)

                        Dim oKHSearchResults As KHFileShare.iKHSearchResults = MainCollabFolder.KHRecentFiles(LastSyncDate)
                        Dim oCurrFile As KHFileShare.iKHShareFile
                        For Each SearchResult As KHFileShare.iKHSearchResult In oKHSearchResults.KHResults
                            oCurrFile = SearchResult.KHFile

                            Dim dsMatters As DataSet = Nothing
                            Dim sSQLStm As String = String.Empty

                            ' The lookup uses the file's parent folder id, so several recent files
                            ' in one folder repeat the same query.
                            sSQLStm = ResCode.GetSQLStatement("GetMatterForRecentlyAccessedShareFolder", oFssr.ServerID.ToString, oCurrFile.KHParentId)
                            Try
                                dsMatters = DBCode.FillDataSetFromSQLStatement(sSQLStm)
                            Catch ex As Exception
                                Globals.WriteEventLogError("GetMatterForRecentlyAccessedShareFolder", ex)
                                ' The parameters are logged separately so the failing server and
                                ' folder pair can be identified. Processing then continues with
                                ' the next file.
                                Dim sDataEntry As String = "GetMatterForRecentlyAccessedShareFolder (Data)" & vbCrLf &
                                    "   ServerID: " & oFssr.ServerID.ToString & vbCrLf &
                                    "    ParentID: " & oCurrFile.KHParentId
                                Globals.WriteEventLogEntry(sDataEntry, System.Diagnostics.EventLogEntryType.Error)
                            End Try
                            If dsMatters IsNot Nothing Then
                                If dsMatters.Tables IsNot Nothing AndAlso dsMatters.Tables.Count > 0 AndAlso dsMatters.Tables(0).Rows IsNot Nothing AndAlso dsMatters.Tables(0).Rows.Count > 0 Then
                                    For Each dtrMatter As DataRow In dsMatters.Tables(0).Rows
                                        Dim oMatterToSyncOne As New MatterToSync
                                        oMatterToSyncOne.MatterCode = dtrMatter("MatterCode")
                                        oMatterToSyncOne.MatterDescription = dtrMatter("MatterDescription")
                                        oMatterToSyncOne.ClientCode = dtrMatter("ClientCode")
                                        oMatterToSyncOne.ClientName = dtrMatter("ClientName")
                                        ' Keyed by MatterCode, and the first row found wins. Later
                                        ' hits for the same matter, from another file or another
                                        ' server, are dropped, so each matter is synchronised
                                        ' once.
                                        If Not MatterList.ContainsKey(oMatterToSyncOne.MatterCode) Then
                                            MatterList.Add(oMatterToSyncOne.MatterCode, oMatterToSyncOne)
                                        End If
                                    Next
                                End If
                            End If
                        Next
                        Catch ex As Exception
                            Globals.WriteEventLogError("GetFileServerFolders", ex)
                        End Try
                    Next
                End If
                ' The dataset is released and cleared before the variable is reused for the
                ' refresh query.
                Try
                    ds.Dispose()
                Catch
                End Try
                ds = Nothing
            End If

            ' This runs even when no file server rows were returned, so flagged matters are still
            ' synchronised.
            SQLStm = ResCode.GetSQLStatement("GetFSSMattersToRefresh")

            Try
                ds = DBCode.FillDataSetFromSQLStatement(SQLStm)
            Catch ex As Exception
                Globals.WriteEventLogError("GetFSSMattersToRefresh", ex)
            End Try
            If ds IsNot Nothing Then
                If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                    For Each dtr In ds.Tables(0).Rows
                        Dim oMatterToSyncOne As New MatterToSync
                        oMatterToSyncOne.MatterCode = dtr("MATTER")
                        oMatterToSyncOne.MatterDescription = dtr("MATTERDESCRIPTION")
                        oMatterToSyncOne.ClientCode = dtr("CLIENTCODE")
                        oMatterToSyncOne.ClientName = dtr("CLIENTNAME")
                        ' Matters already found through recent files keep their first description
                        ' and client values. This list only adds matter codes not yet present.
                        If Not MatterList.ContainsKey(oMatterToSyncOne.MatterCode) Then
                            MatterList.Add(oMatterToSyncOne.MatterCode, oMatterToSyncOne)
                        End If
                    Next
                End If
                Try
                    ds.Dispose()
                Catch
                End Try
            End If

            ' MatterList should now contain all matters for which Fileshares have recently been updated.

            Dim MatterItem As MatterToSync

            ' Dictionary enumeration order is not guaranteed, so matters are not synchronised in
            ' any defined order.
            For Each MatterItem In MatterList.Values
                FileSharingGlobals.SynchronizeFolderShares(MatterItem.MatterCode, MatterItem.MatterDescription, MatterItem.ClientCode, MatterItem.ClientName)
            Next

        Else
            ' No database connection
            Globals.WriteEventLogEntry("Database connection failed", EventLogEntryType.Error)
        End If
        ' Reached whether or not ReConnect succeeded.
        Globals.Disconnect()

    End Sub

    Private Shared Sub InstallThis()
        Dim oReg As Microsoft.Win32.RegistryKey = Nothing
        Try
            oReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\.NetFramework", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception

        End Try

        If oReg Is Nothing Then
            Return
        End If

        Dim sWinPath As String = ""
        Try
            sWinPath = oReg.GetValue("InstallRoot") + "v4.0.30319\InstallUtil.exe"
        Catch ex As Exception
        End Try

        Dim sPath As String = ""
        Dim sBat As String = ""
        Dim sName As String = ""
        Dim sServerPath As String = String.Empty

        Try
            sName = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString()
            If String.IsNullOrEmpty(sName) Then
                sName = ""
            End If
            ' The assembly full name has the form "Name, Version=..., Culture=...,
            ' PublicKeyToken=...". Only the part before the first comma is kept.
            If sName.IndexOf(",") >= 0 Then
                sName = sName.Substring(0, sName.IndexOf(","))
            End If
            Dim oCodeBaseUri As New System.Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
            sServerPath = oCodeBaseUri.LocalPath
            sPath = Path.GetDirectoryName(sServerPath)
            sBat = Path.Combine(sPath, "Uninstall.bat")
            ' The service executable must sit in the same folder as this assembly.
            sPath = Path.Combine(sPath, "KHFSSyncService.exe")
        Catch ex As Exception

        End Try

        If String.IsNullOrEmpty(sPath) Then
            Return
        End If

        Dim sInstallBat As String = Path.Combine(Path.GetTempPath, "InstallKHFSSyncService.bat")

        Try
            ' A leftover batch file is made writable and deleted first. If that fails,
            ' WriteAllText below either overwrites the file or throws into the message box.
            If File.Exists(sInstallBat) Then
                Try
                    File.SetAttributes(sInstallBat, IO.FileAttributes.Normal)
                Catch
                End Try
                Try
                    File.Delete(sInstallBat)
                Catch
                End Try
            End If
        Catch
        End Try

        Try
            Dim sTxt As String = "ECHO OFF" & vbCrLf & sWinPath & " """ & sPath & """" & vbCrLf &
                                 "ECHO -" & vbCrLf &
                                 "ECHO -" & vbCrLf &
                                 "ECHO PLEASE TAKE NOTE OF THE FOLLOWING INSTRUCTION:" & vbCrLf &
                                 "ECHO To uninstall, run " & sBat & " using ""Run As Administrator""" & vbCrLf &
                                 "ECHO -" & vbCrLf &
                                 "ECHO -" & vbCrLf &
                                 "ECHO Do this BEFORE uninstalling the software through the Control Panel" & vbCrLf &
                                 "pause" & vbCrLf &
                                 "exit"
            File.WriteAllText(sInstallBat, sTxt)
            ' The uninstall batch is written beside the executable, so that folder must be
            ' writable. If this write fails, the install batch already exists in the temp folder
            ' but is not started.
            sTxt = "ECHO OFF" & vbCrLf & sWinPath & " /u """ & sPath & """" & vbCrLf &
                                "pause" & vbCrLf &
                                "exit"
            File.WriteAllText(sBat, sTxt)

            ' The batch is started and not waited on, so this method returns while registration
            ' may still be running.
            Process.Start(sInstallBat)
        Catch ex As Exception
            MsgBox("Unable to register the server." & vbCrLf & vbCrLf &
                   "The Setup should be run As Administrator" & vbCrLf & vbCrLf &
                   "To register the service, run the following As Administrator" & vbCrLf &
                   sServerPath & " /install", MsgBoxStyle.Exclamation, "Cannot register Service")
        End Try

    End Sub

    ''' <summary>
    ''' Each step has its own Try, so one failing log call does not stop the others or the shutdown.
    ''' </summary>
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs)

        Try
            Globals.WriteEventLogError("Unhandled Error in KHFSSync application", e.Exception)
        Catch ex As Exception

        End Try

        Try
            Globals.WriteEventLogEntry("Unhandled Error in KHFSSync application (Stack Trace)" & vbCrLf & e.Exception.StackTrace, EventLogEntryType.Error)
        Catch
        End Try

        Try
            ' TargetSite can be Nothing for some exceptions. The surrounding Try absorbs that
            ' case.
            Globals.WriteEventLogEntry("Unhandled Error in KHFSSync application (Target)" & vbCrLf & e.Exception.TargetSite.Module.FullyQualifiedName, EventLogEntryType.Error)
        Catch
        End Try

        Try
            Shutdown()
        Catch
        End Try
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs)
        ' One full iteration runs synchronously inside Startup with no window shown. Shutdown then
        ' ends the process.
        MyMain()

        Me.Shutdown()
    End Sub
End Class


''' <summary>
''' A plain data holder. Its MatterCode serves as the dictionary key that removes duplicate matters.
''' </summary>
Public Class MatterToSync
    Public Property MatterCode As String
    Public Property MatterDescription As String
    Public Property ClientCode As String
    Public Property ClientName As String
End Class

''' <summary>
''' The key and IV are rebuilt from the shared constants on every call. Encrypt and Decrypt are
''' inverses only while those constants stay unchanged, and changing any of them makes stored
''' ciphertext unreadable.
''' </summary>
Public NotInheritable Class Encryption

    Private Sub New()
        ' The only purpose of this class is to wrap some helper
        ' methods, so there is no need to ever instantiate it.
    End Sub 'New

    '**
    ' The passphrase, salt value, hash algorithm, password iterations,
    ' initialization vector, and key size constants represent constraints
    ' used to generate the password encryption key.
    '**
    Private Shared passPhrase As String = "<PASS_PHRASE>"
    Private Shared saltValue As String = "<SALT_VALUE>"
    Private Shared hashAlgorithm As String = "MD5"
    Private Shared passwordIterations As Integer = 5
    Private Shared initVector As String = "<INIT_VECTOR>"
    Private Shared keySize As Integer = 256


    '**
    ' This method encrypts the plaintext string using the Rijndael
    ' algorithm and returns ciphertext in base64-encoded format.
    '
    ' @param plainText string value to encrypt
    '
    ' @returns encrypted text value as base64-encoded string
    '**
    Public Shared Function Encrypt(plaintext As String) As String
        ' Convert strings into byte arrays.

        Dim initVectorBytes As Byte() = Text.Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte() = Text.Encoding.ASCII.GetBytes(saltValue)

        Dim plainTextBytes As Byte() = Text.Encoding.UTF8.GetBytes(plaintext)

        ' The salt must be at least 8 bytes, or the Rfc2898DeriveBytes constructor throws.
        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)

        ' 256 \ 8 gives a 32-byte key.
        Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)

        Dim symmetricKey As New RijndaelManaged()

        symmetricKey.Mode = CipherMode.CBC

        ' With the default 128-bit block size the IV must be exactly 16 bytes, or CreateEncryptor
        ' throws.
        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)

        Dim memoryStream As New MemoryStream()

        Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)

        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
        ' FlushFinalBlock adds the default PKCS7 padding, so output is rounded up to the next 16
        ' bytes. For example, 20 plaintext bytes become 32 cipher bytes and 44 Base64 characters,
        ' and 16 bytes also become 32.
        cryptoStream.FlushFinalBlock()

        Dim cipherTextBytes As Byte() = memoryStream.ToArray()

        memoryStream.Close()
        cryptoStream.Close()

        Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)

        Return cipherText
    End Function 'Encrypt


    '**
    ' This method decrypts the ciphertext string using the Rijndael
    ' algorithm and returns plaintext in string format.
    '
    ' @param cipherText base64-encoded string value to decrypt
    '
    ' @returns decrypted text value as string
    '**
    Public Shared Function Decrypt(cipherText As String) As String
        ' Convert strings into byte arrays.
        Dim initVectorBytes As Byte() = Text.Encoding.ASCII.GetBytes(initVector)

        Dim saltValueBytes As Byte() = Text.Encoding.ASCII.GetBytes(saltValue)

        ' Convert our ciphertext into a byte array.
        Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)

        ' First, we must create a password, from which the key will be
        ' derived. This password is generated from the specified
        ' passphrase and salt value. Password creation can be
        ' done in several iterations.
        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)

        ' Use the password to generate pseudo-random bytes for the
        ' encryption key. Specify the size of the key in bytes (instead
        ' of bits).
        Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)

        ' Create uninitialized Rijndael encryption object.
        Dim symmetricKey As New RijndaelManaged()

        ' It is reasonable to set encryption mode to Cipher Block
        ' Chaining (CBC). Use default options for other symmetric key
        ' parameters.
        symmetricKey.Mode = CipherMode.CBC

        ' Generate decryptor from the existing key bytes and
        ' initialization vector. Key size will be defined based on the
        ' number of the key bytes.
        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

        ' Define memory stream which will be used to hold encrypted data.
        Dim memoryStream As New MemoryStream(cipherTextBytes)

        ' The IV and key must match those used by Encrypt. Otherwise the padding check fails and
        ' the read throws.
        Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)

        ' Since at this point we don't know what the size of decrypted 
        ' data will be, allocate the buffer long enough to hold cipherText; 
        ' plaintext is never longer than cipherText. At decryption,
        ' we will measure the data and assign the right length to the
        ' plaintext array.

        Dim plainTextBytes As Byte() = New Byte(0 To cipherTextBytes.Length - 1) {}

        ' Start decrypting.
        Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)

        ' Close both streams.
        memoryStream.Close()
        cryptoStream.Close()

        ' Only the bytes actually read are decoded, so the unused tail of the buffer is excluded.
        Dim plainText As String = Text.Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)

        Return plainText
    End Function 'Decrypt
End Class
