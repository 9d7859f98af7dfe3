' Stand-in for the outside SQL Server access library (DBUtilities): the same calls over an SQLite
' file, through Mono.Data.Sqlite. ConnectData is the file's path; GUIDs are stored as text.

Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace DBUtilities

    Public Class dbTable
        Public DataTable As DataTable
        Public RowCount As Integer
        Dim Adapter As SqliteDataAdapter

        ''' <summary>
        ''' Reads SQL into DataTable, named TableName, with its primary key; Fill False reads the
        ''' columns alone. Exclusive is taken; SQLite's own locking serves. Parameters holds the
        ''' named values of the SQL. Errors go into ErrMsg.
        ''' </summary>
        Public Sub New(ByVal ConnectData As String, ByVal SQL As String, ByVal TableName As String, ByVal Fill As Boolean, ByVal Exclusive As Boolean, ByRef ErrMsg As String, Optional ByVal Parameters As Dictionary(Of String, Object) = Nothing)
            DataTable = New DataTable(TableName)
            Try
                ' SQL Server's "SELECT TOP n ..." and '{guid}' literals in SQLite's form.
                SQL = Regex.Replace(SQL, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                SQL = Regex.Replace(SQL, "'\{([0-9A-Fa-f-]+)\}'", "'$1'")
                Adapter = New SqliteDataAdapter(SQL, New SqliteConnection("Data Source=" & ConnectData & ";BinaryGUID=False"))
                If Not IsNothing(Parameters) Then
                    For Each Parameter In Parameters
                        Adapter.SelectCommand.Parameters.AddWithValue(Parameter.Key, Parameter.Value)
                    Next
                End If
                Adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                If Fill Then Adapter.Fill(DataTable) Else Adapter.FillSchema(DataTable, SchemaType.Source)
                RowCount = DataTable.Rows.Count
            Catch ex As Exception
                ErrMsg = ex.Message
            End Try
        End Sub
        ''' <summary>
        ''' Writes the added, changed and deleted rows of DataTable back, by primary key.
        ''' </summary>
        Public Sub Save(ByRef ErrMsg As String)
            Try
                Dim Builder As New SqliteCommandBuilder(Adapter)
                Builder.ConflictOption = ConflictOption.OverwriteChanges
                Adapter.Update(DataTable)
            Catch ex As Exception
                ErrMsg = ex.Message
            End Try
        End Sub
    End Class

    Public Module dbMisc
        ''' <summary>
        ''' Copies each column that both tables have, except ToRow's primary key. A null overwrites
        ''' only when OverwriteIfNull.
        ''' </summary>
        Public Sub CopyDataRow(ByVal FromRow As DataRow, ByVal ToRow As DataRow, ByVal OverwriteIfNull As Boolean)
            For Each Column As DataColumn In ToRow.Table.Columns
                If FromRow.Table.Columns.Contains(Column.ColumnName) AndAlso Not ToRow.Table.PrimaryKey.Contains(Column) Then
                    If OverwriteIfNull OrElse Not IsDBNull(FromRow(Column.ColumnName)) Then ToRow(Column) = FromRow(Column.ColumnName)
                End If
            Next
        End Sub
    End Module

End Namespace
