''' <summary>
''' Exercises Area against its own SQLite file: each test builds Projects on that file, makes or
''' reloads areas, and checks them both in memory and by querying the file directly. NewArea turns
''' WKT into bounds and vertices. AddPoint inserts points with a chosen project and projection.
''' Selected reads back the PointIds that a search wrote for the area's selection. The search tests
''' read the file right after Search, so they rely on Search writing its selection itself.
''' </summary>
Public Class AreaTests
    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so NewDatabase and a new ProjectId
    ''' run again for every test.
    ''' </summary>
    ReadOnly ConnectData As String = NewDatabase()
    ReadOnly ProjectId As Guid = Guid.NewGuid

    ''' <summary>
    ''' UpdateCoordinates fills the bounds and the numbered vertices from Wkt, as the ring test
    ''' checks, so areas made here carry both.
    ''' </summary>
    Private Function NewArea(ByVal Project As Project, ByVal Wkt As String) As Area
        NewArea = New Area(Project, "Search")
        NewArea.Wkt = Wkt
        NewArea.UpdateCoordinates()
    End Function
    Private Function AddPoint(ByVal ProjectId As Guid, ByVal X1 As Double, ByVal Y1 As Double, Optional ByVal Projection1 As Integer = 32633, Optional ByVal ConnectData As String = Nothing) As Guid
        AddPoint = Guid.NewGuid
        ' @P4 and @P3 are reused for X2 and Y2, which swaps the primary pair; a ConnectData of
        ' Nothing falls back to this test's own file.
        Execute(If(ConnectData, Me.ConnectData), "INSERT INTO Points (PointId, ProjectId, Projection1, X1, Y1, Projection2, X2, Y2) VALUES (@P0, @P1, @P2, @P3, @P4, 4326, @P4, @P3)", AddPoint, ProjectId, Projection1, X1, Y1)
    End Function
    Private Function Selected(ByVal Area As Area) As List(Of Guid)
        Selected = New List(Of Guid)
        ' Reads the file rather than Area.Selection.SelectionIds, so it sees only what Search
        ' saved.
        For Each Row As DataRow In Query(ConnectData, "SELECT PointId FROM SelectionIds WHERE SelectionId = '" & Area.Selection.SelectionId.ToString & "'").Rows
            Selected.Add(Row("PointId"))
        Next
    End Function

    <Fact>
    Public Sub NewAreasTakeTheFirstFreeNameAndTheProjectsDefaults()
        Dim Area01 As New Area(New Project(ConnectData, ProjectId), "Area01")
        ' Area01 is saved before the second Project is built, so that Project loads it and the
        ' unnamed area must take Area02.
        Area01.Save()

        Dim Project As New Project(ConnectData, ProjectId)
        Dim Area As New Area(Project)
        Dim Bounded As New Area(Project, "Bounded", 1, 2, 3, 4)

        Assert.Equal("Area02", Area.AreaName)
        Assert.Equal(ProjectId, Bounded.DataRow("ProjectId"))
        Assert.Equal({1.0, 2.0, 3.0, 4.0}, {Bounded.DataRow("XMin"), Bounded.DataRow("YMin"), Bounded.DataRow("XMax"), Bounded.DataRow("YMax")})
        Assert.True(Bounded.DataRow("Primary") And Bounded.DataRow("Overwrite") And Bounded.DataRow("Active"))
        ' Three rows: Area01 loaded from the file plus the two areas made here, so each new Area
        ' adds its row to the project's Areas table.
        Assert.Equal(3, Project.PointDataSet.AreasDataTab.Rows.Count)
    End Sub

    <Fact>
    Public Sub SavedAreaComesBackWholeAndDeleteRemovesIt()
        Dim Area = NewArea(New Project(ConnectData, ProjectId), "POLYGON ((0 0, 0 500, 1000 500, 0 0))")
        Area.Description = "Trench"
        Area.Save()

        Dim Loaded As New Area(New Project(ConnectData, ProjectId), Area.AreaId)
        Assert.Equal({"Search", "Trench"}, {Loaded.AreaName, Loaded.Description})
        Assert.Equal({0.0, 0.0, 1000.0, 500.0}, {Loaded.XMin, Loaded.YMin, Loaded.XMax, Loaded.YMax})
        ' In Sequence order the triangle's X values are 0, 0, 1000, 0, with the closing point
        ' kept.
        Assert.Equal({0.0, 0.0, 1000.0, 0.0}, Loaded.AreaVertices.OrderBy(Function(V) V.Sequence).Select(Function(V) V.X))

        Loaded.ProjectId = Guid.Empty
        Loaded.UpdateRowKeys()
        ' A ProjectId of Guid.Empty is written as DBNull, the same marker PointDataSet uses for
        ' "no project".
        Assert.True(IsDBNull(Loaded.DataRow("ProjectId")))

        Loaded.Delete()
        Loaded.Project.PointDataSet.Save(Nothing, Nothing)
        ' Saving after Delete removes the vertex rows too, so both tables end empty.
        Assert.Equal(0, Query(ConnectData, "SELECT * FROM Areas").Rows.Count)
        Assert.Equal(0, Query(ConnectData, "SELECT * FROM AreaVertices").Rows.Count)
    End Sub

    <Fact>
    Public Sub CopyTakesTheValuesButKeepsItsIdAndVertices()
        Dim Project As New Project(ConnectData, ProjectId)
        Dim Area = NewArea(Project, "POLYGON ((0 0, 0 10, 10 10, 10 0, 0 0))")
        Dim Other As New Area(Project, "Other")
        Other.Description = "From other"
        Other.UpdateRow()

        Area.Copy(Other)
        ' Copy takes Other's name and description but keeps its own AreaId and five vertices; XMin
        ' stays 0 while Other has no bound to give.
        Assert.Equal({"Other", "From other"}, {Area.AreaName, Area.Description})
        Assert.Equal(0.0, Area.XMin)
        Assert.NotEqual(Other.AreaId, Area.AreaId)
        Assert.Equal(5, Area.AreaVertices.Count)

        Area.Copy(Other, True)
        ' With True, Other's missing XMin overwrites the 0 and reads back as -999.
        Assert.Equal(-999.0, Area.XMin)
    End Sub

    <Fact>
    Public Sub SetDataSourceReachesTheDatabase()
        Dim Area As New Area(New Project(ConnectData, ProjectId), "Area01")
        Dim DataSourceId = Guid.NewGuid

        Area.SetDataSource(DataSourceId)
        Area.Project.PointDataSet.Save(Nothing, Nothing)

        Assert.Equal(DataSourceId, New Project(ConnectData, ProjectId).Areas(0).DataSourceId)
    End Sub

    <Fact>
    Public Sub UpdateWKTWritesTheVerticesOrTheBounds()
        Dim Project As New Project(ConnectData, ProjectId)
        Dim Area As New Area(Project, "Bounds", 0, 0, 1000, 500)

        Area.UpdateWKT()
        ' Bounds 0, 0, 1000, 500 give (XMin YMin), (XMin YMax), (XMax YMax), (XMax YMin) and the
        ' first corner again; the doubled spaces are part of the exact text.
        Assert.Equal("POLYGON (( 0  0,  0  500,  1000  500,  1000  0,  0  0))", Area.Wkt)

        Area = NewArea(Project, "POLYGON ((1 2, 3 4, 5 2, 1 2))")
        Area.UpdateWKT()
        ' With vertices present, their Sequence order is written instead of the bounding box.
        Assert.Equal("POLYGON (( 1  2,  3  4,  5  2,  1  2))", Area.Wkt)
    End Sub

    <Fact>
    Public Sub UpdateCoordinatesReadsBoundsAndEveryRing()
        Dim Area = NewArea(New Project(ConnectData, ProjectId), "POLYGON ((0 0, 0 100, 200 100, 200 0, 0 0), (10 10, 10 20, 20 20, 10 10))")

        Assert.Equal({0.0, 0.0, 200.0, 100.0}, {Area.XMin, Area.YMin, Area.XMax, Area.YMax})
        Assert.Equal(200.0, Area.DataRow("XMax"))
        ' A 5-point shell plus a 4-point hole gives Sequences 0 to 8; index 7 is the hole's third
        ' point (20 20), so its Y is 20.
        Assert.Equal(Enumerable.Range(0, 9), Area.AreaVertices.Select(Function(V) V.Sequence))
        Assert.Equal(20.0, Area.AreaVertices(7).Y)
    End Sub

    <Fact>
    Public Sub UpdateMinMaxTakesTheVerticesBounds()
        Dim Area = NewArea(New Project(ConnectData, ProjectId), "POLYGON ((5 -1, 2 8, 9 3, 5 -1))")
        Area.XMin = 0

        ' XMin is set to 0 first, so the result must come from the vertices: x 5, 2, 9 gives 2 and
        ' 9, and y -1, 8, 3 gives -1 and 8.
        Area.UpdateMinMax()
        Assert.Equal({2.0, -1.0, 9.0, 8.0}, {Area.XMin, Area.YMin, Area.XMax, Area.YMax})
    End Sub

    <Fact>
    Public Sub UpdateTreeAddsThreeLevelsOfCells()
        Dim Area As New Area(New Project(ConnectData, ProjectId), "Site", 0, 0, 2000, 2000)

        Area.UpdateTree()
        Area.Save()

        Dim Cells = Query(ConnectData, "SELECT * FROM Areas WHERE sAreaId IS NOT NULL").Rows.Cast(Of DataRow)
        ' 84 rows carry a parent sAreaId and only 4 of them are active; one cell reaches XMax
        ' 2000, the area's own right edge.
        Assert.Equal(84, Cells.Count)
        Assert.Equal(4, Cells.Where(Function(Row) Row("Active")).Count)
        Assert.Contains(Cells, Function(Row) Row("Area") = "Block 1 1000 1000 0" AndAlso Row("sAreaId") = Area.AreaId)
        Assert.Contains(Cells, Function(Row) Row("Area") = "Block 3 0250 1750 1750" AndAlso Row("XMax") = 2000.0)
    End Sub

    <Fact>
    Public Sub SearchSelectsThePointsInsideThePolygonAndTellsTheForm()
        Dim Inside = AddPoint(ProjectId, 10, 10)
        AddPoint(ProjectId, 90, 90)
        Dim Area = NewArea(New Project(ConnectData, ProjectId), "POLYGON ((0 0, 0 100, 100 0, 0 0))")
        Dim Form As New TestForm

        Area.Search(Form)

        ' Inside the triangle x + y ≤ 100: (10, 10) sums to 20 and is selected, while (90, 90)
        ' sums to 180 and is not.
        Assert.Equal({Inside}, Selected(Area))
        Assert.Equal(Area.Selection.SelectionId, Query(ConnectData, "SELECT SelectionId FROM Selections WHERE Selection = 'Search'").Rows(0)(0))
        ' Search reports to the form by setting Msg.Text and calling ProgressEnd, which TestForm
        ' records.
        Assert.Equal("Finished ...", Form.Msg.Text)
        Assert.True(Form.Ended)
    End Sub

    <Fact>
    Public Sub SearchFiltersByProjectCoordinateAndProjection()
        Dim Ours = AddPoint(ProjectId, 10, 10)
        Dim Theirs = AddPoint(Guid.NewGuid, 20, 20)
        Dim Geographic = AddPoint(ProjectId, 30, 30, 4326)
        Dim Area As New Area(New Project(ConnectData, ProjectId), "Box", 0, 0, 50, 50)

        Area.Search()
        ' By default neither project nor projection narrows the search, so all three points match.
        Assert.Equal(3, Selected(Area).Count)

        Area.ProjectPointsOnly = True
        Area.Projection = 32633
        Area.Search()
        ' ProjectPointsOnly drops Theirs, and Projection 32633 drops Geographic, which is stored
        ' in 4326.
        Assert.Equal({Ours}, Selected(Area))

        ' The secondary coordinates hold Y1, X1 in EPSG 4326.
        Area.ProjectPointsOnly = False
        Area.Primary = False
        Area.Projection = 4326
        Area.XMin = 25
        ' With Primary False the X2, Y2 pairs (10, 10), (20, 20) and (30, 30) are all in 4326, so
        ' only XMin 25 separates them and Geographic alone remains.
        Area.Search()
        Assert.Equal({Geographic}, Selected(Area))
    End Sub

    <Fact>
    Public Sub SearchAddsWithoutOverwriteAndReplacesWithIt()
        Dim First = AddPoint(ProjectId, 10, 10)
        Dim Area As New Area(New Project(ConnectData, ProjectId), "Box", 0, 0, 50, 50)
        Area.Search()
        Dim Second = AddPoint(ProjectId, 20, 20)

        ' The point found again is not listed a second time.
        Area.Overwrite = False
        Area.Search()
        ' The order is not fixed, so both lists are sorted before they are compared.
        Assert.Equal({First, Second}.OrderBy(Function(Id) Id), Selected(Area).OrderBy(Function(Id) Id))
        Assert.Equal(2, Area.Selection.SelectionIds.Count)

        Execute(ConnectData, "DELETE FROM Points WHERE PointId = @P0", First)
        Area.Overwrite = True
        ' With Overwrite the earlier selection is replaced, so First, now gone from Points, drops
        ' out.
        Area.Search()
        Assert.Equal({Second}, Selected(Area))
    End Sub

    <Fact>
    Public Sub SearchAddsThePointsOfASecondDatabase()
        Dim Second = NewDatabase()
        Dim Here = AddPoint(ProjectId, 10, 10)
        Dim There = AddPoint(ProjectId, 20, 20, ConnectData:=Second)
        Dim Area As New Area(New Project(ConnectData, ProjectId), "Box", 0, 0, 50, 50)
        Area.DB2 = New MetaDataUtilities2.DB With {.DBConnect = Second, .DBFormat = New MetaDataUtilities2.DBFormat With {.DBFormat = "GeoGIS2020"}}

        Area.Search()
        Assert.Equal({Here, There}.OrderBy(Function(Id) Id), Selected(Area).OrderBy(Function(Id) Id))
    End Sub

    <Fact>
    Public Sub FindByAreaIgnoresCaseAndSpaces()
        Dim Project As New Project(ConnectData, ProjectId)
        Dim Area01 As New Area(Project, "Area01")
        Project.Areas.AddRange({New Area(Project, "Area02"), Area01})

        ' Both finders return predicates for List.Find; Area02, which comes earlier in the list,
        ' is passed over.
        Assert.Same(Area01, Project.Areas.Find(Area.FindByArea(" area01 ")))
        Assert.Same(Area01, Project.Areas.Find(Area.FindByAreaId(Area01.AreaId)))
    End Sub
End Class

''' <summary>
''' The caller's form that Area.Search tells when it is finished.
''' </summary>
Public Class TestForm
    Public Class Label
        Public Text As String
    End Class
    Public Msg As New Label
    Public Ended As Boolean
    Public Sub ProgressEnd()
        Ended = True
    End Sub
End Class
