''' <summary>
''' The program's SQL statements by name. Each value is put in as a quoted literal, its quotes
''' doubled, since callers hand DBCode only the statement's text.
''' </summary>
Public Class ResCode

    Public Shared Function GetSQLStatement(ByVal sName As String, ByVal ParamArray sValues As String()) As String
        Dim sSQL As String
        Select Case sName
            Case "GetMatterForRecentlyAccessedShareFolder"
                ' {0} the server's id, {1} the share folder's id
                sSQL = "SELECT [M].[Code] AS [MatterCode], [M].[Description] AS [MatterDescription], [C].[Code] AS [ClientCode], [C].[Name] AS [ClientName] " &
                       "FROM [dbo].[FileSharingMatterFolders] [FMF] INNER JOIN [dbo].[Matters] [M] ON [M].[Code] = [FMF].[MatterCode] " &
                       "INNER JOIN [dbo].[Clients] [C] ON [C].[Code] = [M].[ClientCode] WHERE [FMF].[ServerID] = {0} AND [FMF].[ShareFolderID] = {1}"
            Case "GetFSSMattersToRefresh"
                sSQL = "SELECT [M].[Code] AS [MATTER], [M].[Description] AS [MATTERDESCRIPTION], [C].[Code] AS [CLIENTCODE], [C].[Name] AS [CLIENTNAME] " &
                       "FROM [dbo].[Matters] [M] INNER JOIN [dbo].[Clients] [C] ON [C].[Code] = [M].[ClientCode] WHERE [M].[FSSRefresh] = 1"
            Case Else
                Throw New ArgumentException("No SQL statement named " & sName)
        End Select
        Return String.Format(sSQL, sValues.Select(Function(s) "'" & s.Replace("'", "''") & "'").ToArray)
    End Function

End Class
