' STAND-IN for the larger program's data library (KeyhouseData.DBCode), which connects to the
' practice's SQL Server database. SQL Server can't be had here, so this runs the statements on
' SQLite: the database file named by the connection string's Data Source is attached as dbo,
' so that [dbo].[Table] names it.

Namespace KeyhouseData

    Public Class DBCode

        Private Shared moConnection As SqliteConnection

        ''' <summary>
        ''' False when the connection string names no database file that exists.
        ''' </summary>
        Public Shared Function Connect(ByVal sConnectionString As String) As Boolean
            Dim oBuilder As New Common.DbConnectionStringBuilder()
            oBuilder.ConnectionString = sConnectionString
            Dim sFile As String = oBuilder("Data Source")
            If Not IO.File.Exists(sFile) Then Return False
            moConnection = New SqliteConnection("Data Source=:memory:")
            moConnection.Open()
            Using oCommand As New SqliteCommand("ATTACH DATABASE @file AS dbo", moConnection)
                oCommand.Parameters.AddWithValue("@file", sFile)
                oCommand.ExecuteNonQuery()
            End Using
            Return True
        End Function

        Public Shared Sub Disconnect()
            If moConnection IsNot Nothing Then moConnection.Dispose()
            moConnection = Nothing
        End Sub

        ''' <summary>
        ''' Runs sSQL; its values, if any, are bound as @p0, @p1 and so on.
        ''' </summary>
        Public Shared Function FillDataSetFromSQLStatement(ByVal sSQL As String, ByVal ParamArray oValues As Object()) As DataSet
            ' SQLite reads ISNULL as a postfix operator; IFNULL is the same function there.
            Using oCommand As New SqliteCommand(Regex.Replace(sSQL, "\bISNULL\(", "IFNULL(", RegexOptions.IgnoreCase), moConnection)
                For i As Integer = 0 To oValues.Length - 1
                    oCommand.Parameters.AddWithValue("@p" & i, oValues(i))
                Next
                Dim ds As New DataSet
                Using oAdapter As New SqliteDataAdapter(oCommand)
                    oAdapter.Fill(ds)
                End Using
                Return ds
            End Using
        End Function

    End Class

End Namespace
