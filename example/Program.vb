Imports Mono.Data.Sqlite

''' <summary>
''' Example: mono Example.exe points.db. Makes the database, with a few points in EPSG 4326, when
''' the file does not exist yet; puts every point into EPSG 32633, searches an area and prints
''' the area's WKT and the PointIds that the search selected.
''' </summary>
Module Program
    Sub Main(ByVal Args() As String)
        Dim ConnectData As String = Args(0)

        If Not IO.File.Exists(ConnectData) Then
            Using Connection As New SqliteConnection("Data Source=" & ConnectData & ";BinaryGUID=False"), Command As New SqliteCommand(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")), Connection)
                Connection.Open()
                Command.ExecuteNonQuery()

                Command.CommandText = "INSERT INTO Points (PointId, Projection1, X1, Y1) VALUES (@PointId, 4326, @Longitude, @Latitude)"
                For Each Position In {({15.0, 45.0}), ({15.01, 45.01}), ({15.2, 45.2})}
                    Command.Parameters.Clear()
                    Command.Parameters.AddWithValue("@PointId", Guid.NewGuid)
                    Command.Parameters.AddWithValue("@Longitude", Position(0))
                    Command.Parameters.AddWithValue("@Latitude", Position(1))
                    Command.ExecuteNonQuery()
                Next
            End Using
        End If

        Dim Database As New Database(ConnectData)
        Database.Projection = 32633
        Database.Path = AppDomain.CurrentDomain.BaseDirectory
        Database.UpdateProject()

        Dim Area As New Area(New Project(ConnectData), "Example", 499000, 4982000, 502000, 4985000)
        Area.UpdateWKT()
        Area.Save()
        Area.Search()

        Console.WriteLine(Area.Wkt)
        For Each SelectionId In Area.Selection.SelectionIds
            Console.WriteLine(SelectionId.PointId)
        Next
    End Sub
End Module
