''' <summary>
''' The service's registry key, the event log and the database connection of one iteration.
''' </summary>
Public Class Globals

    ''' <summary>
    ''' The service's key under HKEY_LOCAL_MACHINE. It holds DebugMode and ConnectionString.
    ''' </summary>
    Private Const msServiceRegistryKey As String = "SOFTWARE\KHFSSyncService"
    Private Const msEventLogSource As String = "KHFSSync"

    ''' <summary>
    ''' Opens the service's key for writing, creating it when it is missing.
    ''' </summary>
    Public Shared Function GetKHSyncServiceRegistryKey() As Microsoft.Win32.RegistryKey
        Return Microsoft.Win32.Registry.LocalMachine.CreateSubKey(msServiceRegistryKey)
    End Function

    Public Shared Sub WriteEventLogEntry(ByVal sText As String, ByVal eType As EventLogEntryType)
        If Not EventLog.SourceExists(msEventLogSource) Then
            EventLog.CreateEventSource(msEventLogSource, "Application")
        End If
        EventLog.WriteEntry(msEventLogSource, sText, eType)
    End Sub

    Public Shared Sub WriteEventLogError(ByVal sWhere As String, ByVal ex As Exception)
        WriteEventLogEntry(sWhere & vbCrLf & ex.Message, EventLogEntryType.Error)
    End Sub

    ''' <summary>
    ''' Connects the database with the ConnectionString value of the service's key. False when
    ''' there is no such value or the database cannot be opened.
    ''' </summary>
    Public Shared Function ReConnect() As Boolean
        Try
            Dim sConnectionString As String = GetKHSyncServiceRegistryKey.GetValue("ConnectionString", String.Empty)
            If String.IsNullOrEmpty(sConnectionString) Then Return False
            KeyhouseData.DBCode.Disconnect()
            Return KeyhouseData.DBCode.Connect(sConnectionString)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Sub Disconnect()
        KeyhouseData.DBCode.Disconnect()
    End Sub

End Class
