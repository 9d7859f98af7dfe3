''' <summary>
''' Tests the Database class against a fresh SQLite file built from Schema.sql for each test. The
''' first test checks that the first open saves the single DB row and that later opens read it. The
''' second checks that nulls in a row become marker values and are written back as DBNull. The third
''' seeds the Points table with coordinate cases, runs UpdateProject, checks each row through the
''' Values helper, then runs it again and expects no change.
''' </summary>
Public Class DatabaseTests
    ''' <summary>
    ''' xUnit makes a new class instance for each test, so every test gets its own empty database
    ''' file.
    ''' </summary>
    ReadOnly ConnectData As String = NewDatabase()

    <Fact>
    Public Sub FirstOpenSavesTheRowThatLaterOpensRead()
        Dim First As New Database(ConnectData)
        ' The row is changed behind the first object's back, so the second open can only see these
        ' values by reading the table.
        Execute(ConnectData, "UPDATE DB SET Description = 'Survey', Projection = 32633")

        Dim Second As New Database(ConnectData)
        Assert.NotEqual(Guid.Empty, First.DatabaseId)
        Assert.Equal(First.DatabaseId, Second.DatabaseId)
        Assert.Equal({"Survey", "32633"}, {Second.Description, Second.Projection.ToString})
        Assert.Equal(1, Query(ConnectData, "SELECT * FROM DB").Rows.Count)
    End Sub

    <Fact>
    Public Sub NullsBecomeMarkersAndGoBackAsNull()
        Dim Table = Query(ConnectData, "SELECT * FROM DB")
        Dim Row = Table.NewRow

        Dim Database As New Database(Row)
        ' A fresh NewRow holds DBNull in every column, so each property is expected to show its
        ' marker instead.
        Assert.Equal({-999L, False, Guid.Empty, #1/1/1900#, ""}, {Database.Projection, Database.ReOrder, Database.CreatedByUserId, Database.UpdateDate, Database.ACodes})

        Database.Description = "Survey"
        Database.UpdateRow()
        Assert.Equal({"Survey", False}, {Row("Description"), Row("UpdateGeom")})
        ' UpdateGeom is written as False even though it was never set, while markers go back as
        ' DBNull.
        Assert.All({"DatabaseId", "Projection", "CreatedDate", "CreatedByUserId", "ACodes"}, Sub(Column) Assert.True(IsDBNull(Row(Column))))
    End Sub

    <Fact>
    Public Sub UpdateProjectPutsEveryPrimaryIntoTheProjection()
        Const Insert As String = "INSERT INTO Points (PointId, Projection1, X1, Y1, Projection2, X2, Y2, CoordinateMethod1) VALUES (@P0, @P1, @P2, @P3, @P4, @P5, @P6, 'GPS')"
        Dim Converted = Guid.NewGuid, Swapped = Guid.NewGuid, Right = Guid.NewGuid, NoPrimary = Guid.NewGuid, Unknown = Guid.NewGuid
        Execute(ConnectData, Insert, Converted, 4326, 15, 45, DBNull.Value, DBNull.Value, DBNull.Value)
        Execute(ConnectData, Insert, Swapped, 4326, 15, 45, 32633, 400000, 5000000)
        Execute(ConnectData, Insert, Right, 32633, 500000, 5000000, 4326, 15.5, 45)
        Execute(ConnectData, Insert, NoPrimary, DBNull.Value, DBNull.Value, DBNull.Value, 4326, 15, 45)
        Execute(ConnectData, Insert, Unknown, 9999, 1, 2, DBNull.Value, DBNull.Value, DBNull.Value)
        Dim Database As New Database(ConnectData) With {.Projection = 32633, .Path = "."}

        Database.UpdateProject()

        Dim Points = Query(ConnectData, "SELECT * FROM Points").Rows.Cast(Of DataRow).ToDictionary(Function(Row) CType(Row("PointId"), Guid))
        ' The geographic primary becomes the secondary, and its method moves with it. The
        ' projected copy becomes the primary, and Longitude and Latitude are filled from the old
        ' primary.
        Assert.Equal("32633 500000 4982950 4326 15 GPS 15 45", Values(Points(Converted), 0, "Projection1", "X1", "Y1", "Projection2", "X2", "CoordinateMethod2", "Longitude", "Latitude"))
        Assert.Equal("32633 400000 5000000 4326 15", Values(Points(Swapped), 6, "Projection1", "X1", "Y1", "Projection2", "X2"))
        ' Latitude 45.2 is not the secondary's 45, so Longitude and Latitude are expected to come
        ' from the projected primary.
        Assert.Equal("32633 500000 5000000 15 45.2", Values(Points(Right), 1, "Projection1", "X1", "Y1", "Longitude", "Latitude"))
        Assert.Equal("32633 500000 4982950 4326 15", Values(Points(NoPrimary), 0, "Projection1", "X1", "Y1", "Projection2", "Longitude"))
        ' DBNull prints as empty, so Join leaves two trailing spaces.
        Assert.Equal("9999 1 2  ", Values(Points(Unknown), 0, "Projection1", "X1", "Y1", "Projection2", "Longitude"))

        Dim Before = Query(ConnectData, "SELECT * FROM Points ORDER BY PointId").Rows.Cast(Of DataRow).Select(Function(Row) Row.ItemArray)
        Database.UpdateProject()
        ' A second run must leave every row unchanged.
        Assert.Equal(Before, Query(ConnectData, "SELECT * FROM Points ORDER BY PointId").Rows.Cast(Of DataRow).Select(Function(Row) Row.ItemArray))
    End Sub

    ''' <summary>
    ''' The row's values in Columns, numbers rounded to Digits, with spaces between.
    ''' </summary>
    Private Function Values(ByVal Row As DataRow, ByVal Digits As Integer, ByVal ParamArray Columns() As String) As String
        ' Join without a delimiter separates with spaces, and only Double values are rounded.
        Values = Join(Columns.Select(Function(Column) If(TypeOf Row(Column) Is Double, Math.Round(Row(Column), Digits), Row(Column)).ToString).ToArray)
    End Function
End Class
