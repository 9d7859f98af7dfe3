Imports Mono.Data.Sqlite

''' <summary>
''' Each test's own temporary database, made from Schema.sql.
''' </summary>
Module TestDatabase
    Function NewDatabase() As String
        NewDatabase = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString & ".db")
        Execute(NewDatabase, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")))
    End Function
    ''' <summary>
    ''' Runs SQL with Values as @P0, @P1 and so on.
    ''' </summary>
    Sub Execute(ByVal ConnectData As String, ByVal SQL As String, ByVal ParamArray Values() As Object)
        Using Connection As New SqliteConnection("Data Source=" & ConnectData & ";BinaryGUID=False"), Command As New SqliteCommand(SQL, Connection)
            For I = 0 To Values.Length - 1
                Command.Parameters.AddWithValue("@P" & I, Values(I))
            Next
            Connection.Open()
            Command.ExecuteNonQuery()
        End Using
    End Sub
    Function Query(ByVal ConnectData As String, ByVal SQL As String) As DataTable
        Query = New DBUtilities.dbTable(ConnectData, SQL, "", True, False, "").DataTable
    End Function
End Module
