' Area wraps one row of the project's areas table, with every column mirrored in a property. The
' constructors either bind to a row they are given, create and add a new row with a fresh AreaId
' and default flags, or fetch a row by AreaId through the point data set. Load copies the row into
' the properties, turning nulls into defaults, and rebuilds the vertex list from child rows;
' UpdateRow writes the properties back, so changes reach the table only through UpdateRow or Save.
' The geometry is held as vertices, as a bounding box and as WKT text, and UpdateWKT,
' UpdateCoordinates and UpdateMinMax derive one form from another. UpdateTree tiles the box with
' nested child areas, and Search gathers points inside the area into a Selection.
Option Compare Text

Imports ProjectionUtilities.Convert
Imports Utilities
Imports MetaDataUtilities2

''' <summary>
''' Each instance is tied to one DataRow held in the inherited DataRow member, and every Load and
''' UpdateRow here reads or writes that row.
''' </summary>
Public Class Area
    Inherits PointObject

    ''' <summary>
    ''' Only the constructor that loads by AreaId fills this field.
    ''' </summary>
    Public ConnectData As String
    ''' <summary>
    ''' The backing fields are public, so code may write them directly; either way nothing reaches
    ''' the DataRow until UpdateRow runs.
    ''' </summary>
    Public _ProjectId As Guid
    Public Property ProjectId As Guid
        Get
            ProjectId = _ProjectId
        End Get
        Set
            _ProjectId = Value
        End Set
    End Property
    Public _AreaId As Guid
    Public Property AreaId As Guid
        Get
            AreaId = _AreaId
        End Get
        Set
            _AreaId = Value
        End Set
    End Property
    ''' <summary>
    ''' This field backs AreaName, which maps to the table column "Area", not "AreaName".
    ''' </summary>
    Public _Area As String
    Public Property AreaName As String
        Get
            AreaName = _Area
        End Get
        Set
            _Area = Value
        End Set
    End Property
    Public _Description As String
    Public Property Description As String
        Get
            Description = _Description
        End Get
        Set
            _Description = Value
        End Set
    End Property
    ''' <summary>
    ''' Load sets -999 when the column is null, and Search adds a projection filter only when the
    ''' value is greater than zero.
    ''' </summary>
    Public _Projection As Integer
    Public Property Projection As Integer
        Get
            Projection = _Projection
        End Get
        Set
            _Projection = Value
        End Set
    End Property
    ''' <summary>
    ''' XMin, YMin, XMax and YMax form the bounding box used by UpdateWKT, UpdateTree and Search;
    ''' each is -999 when its column is null.
    ''' </summary>
    Public _XMin As Double
    Public Property XMin As Double
        Get
            XMin = _XMin
        End Get
        Set
            _XMin = Value
        End Set
    End Property
    Public _YMin As Double
    Public Property YMin As Double
        Get
            YMin = _YMin
        End Get
        Set
            _YMin = Value
        End Set
    End Property
    Public _XMax As Double
    Public Property XMax As Double
        Get
            XMax = _XMax
        End Get
        Set
            _XMax = Value
        End Set
    End Property
    Public _YMax As Double
    Public Property YMax As Double
        Get
            YMax = _YMax
        End Get
        Set
            _YMax = Value
        End Set
    End Property
    ''' <summary>
    ''' UpdateTree sets this on every child block to the AreaId of the area that created it.
    ''' </summary>
    Public _sAreaId As Guid
    Public Property sAreaId As Guid
        Get
            sAreaId = _sAreaId
        End Get
        Set
            _sAreaId = Value
        End Set
    End Property
    Public _PhaseId As Guid
    Public Property PhaseId As Guid
        Get
            PhaseId = _PhaseId
        End Get
        Set
            _PhaseId = Value
        End Set
    End Property
    Public _SelectionId As Guid
    Public Property SelectionId As Guid
        Get
            SelectionId = _SelectionId
        End Get
        Set
            _SelectionId = Value
        End Set
    End Property
    ''' <summary>
    ''' Search uses this flag to choose between the x1/y1/Projection1 columns (True) and the
    ''' x2/y2/Projection2 columns (False).
    ''' </summary>
    Public _Primary As Boolean
    Public Property Primary As Boolean
        Get
            Primary = _Primary
        End Get
        Set
            _Primary = Value
        End Set
    End Property
    ''' <summary>
    ''' When True, Search limits the query to points whose ProjectId equals this area's ProjectId.
    ''' </summary>
    Public _ProjectPointsOnly As Boolean
    Public Property ProjectPointsOnly As Boolean
        Get
            ProjectPointsOnly = _ProjectPointsOnly
        End Get
        Set
            _ProjectPointsOnly = Value
        End Set
    End Property
    ''' <summary>
    ''' When True, Search deletes the selection's existing point ids before adding new ones; when
    ''' False, results add to what is already there.
    ''' </summary>
    Public _Overwrite As Boolean
    Public Property Overwrite As Boolean
        Get
            Overwrite = _Overwrite
        End Get
        Set
            _Overwrite = Value
        End Set
    End Property
    Public _DBId2 As Guid
    Public Property DBId2 As Guid
        Get
            DBId2 = _DBId2
        End Get
        Set
            _DBId2 = Value
        End Set
    End Property
    Public _DrawingId As Guid
    Public Property DrawingId As Guid
        Get
            DrawingId = _DrawingId
        End Get
        Set
            _DrawingId = Value
        End Set
    End Property
    Public _Report As String
    Public Property Report As String
        Get
            Report = _Report
        End Get
        Set
            _Report = Value
        End Set
    End Property
    Public _Enclosure As String
    Public Property Enclosure As String
        Get
            Enclosure = _Enclosure
        End Get
        Set
            _Enclosure = Value
        End Set
    End Property
    ''' <summary>
    ''' UpdateWKT writes this text and UpdateCoordinates parses it.
    ''' </summary>
    Public _Wkt As String
    Public Property Wkt As String
        Get
            Wkt = _Wkt
        End Get
        Set
            _Wkt = Value
        End Set
    End Property
    Public _Geom As String
    Public Property Geom As String
        Get
            Geom = _Geom
        End Get
        Set
            _Geom = Value
        End Set
    End Property
    Public _Active As Boolean
    Public Property Active As Boolean
        Get
            Active = _Active
        End Get
        Set
            _Active = Value
        End Set
    End Property
    Public _DataSourceId As Guid
    Public Property DataSourceId As Guid
        Get
            DataSourceId = _DataSourceId
        End Get
        Set
            _DataSourceId = Value
        End Set
    End Property
    ''' <summary>
    ''' Every constructor sets this, and Search, UpdateTree and Save all reach the data set through
    ''' it.
    ''' </summary>
    Public Project As Project
    ''' <summary>
    ''' Load clears and refills this list from child rows, while UpdateCoordinates only appends to
    ''' it.
    ''' </summary>
    Public AreaVertices As New List(Of AreaVertex)
    ''' <summary>
    ''' Search creates the selection on first use when it is still Nothing.
    ''' </summary>
    Public Selection As Selection
    Public OpenDrawing As Boolean = False
    ''' <summary>
    ''' DB1 and DB2 are the extra point sources for Search; when DB1 is Nothing, Search queries the
    ''' project's own connection in its place.
    ''' </summary>
    Public DB1 As MetaDataUtilities2.DB
    Public DB2 As MetaDataUtilities2.DB

    ''' <summary>
    ''' Binds to a row that already exists; unlike the other constructors it does not add the row to
    ''' the table.
    ''' </summary>
    Public Sub New(ByVal Project As Project, ByVal DataRow As DataRow)
        Try
            Me.Project = Project
            Me.DataRow = DataRow

            Load(Me.DataRow)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Creates a new area and picks the first free name of the form AreaNN.
    ''' </summary>
    Public Sub New(ByVal Project As Project)
        Try
            Me.Project = Project

            ' Loading the new, empty row first sets every property to its null default; the values
            ' below then overwrite the ones that matter.
            DataRow = Me.Project.PointDataSet.AreasDataTab.NewRow

            Load(DataRow)

            ProjectId = Project.ProjectId
            AreaId = Guid.NewGuid

            Dim I As Integer

            Do
                I += 1
                AreaName = "Area" & Format(I, "00")
            Loop While Not IsNothing(Me.Project.Areas.Find(FindByArea(AreaName)))

            ProjectPointsOnly = False
            Primary = True
            Overwrite = True
            Active = True

            ' The values are written into the row before it is added, so the row enters the table
            ' already filled in.
            UpdateRow()

            Me.Project.PointDataSet.AreasDataTab.Rows.Add(DataRow)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Same as the previous constructor, but the given name is used as it stands, with no check
    ''' that it is unique.
    ''' </summary>
    Public Sub New(ByVal Project As Project, ByVal AreaName As String)
        Try
            Me.Project = Project

            DataRow = Me.Project.PointDataSet.AreasDataTab.NewRow

            Load(DataRow)

            ProjectId = Project.ProjectId
            AreaId = Guid.NewGuid
            Me.AreaName = AreaName
            ProjectPointsOnly = False
            Primary = True
            Overwrite = True
            Active = True

            UpdateRow()

            Me.Project.PointDataSet.AreasDataTab.Rows.Add(DataRow)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Creates an area with an explicit bounding box; UpdateTree uses this constructor to create
    ''' each block.
    ''' </summary>
    Public Sub New(ByVal Project As Project, ByVal AreaName As String, ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double)
        Try
            Me.Project = Project

            DataRow = Me.Project.PointDataSet.AreasDataTab.NewRow

            Load(DataRow)

            ProjectId = Project.ProjectId
            AreaId = Guid.NewGuid
            Me.AreaName = AreaName
            Me.XMin = XMin
            Me.YMin = YMin
            Me.XMax = XMax
            Me.YMax = YMax
            ProjectPointsOnly = False
            Primary = True
            Overwrite = True
            Active = True

            UpdateRow()

            Me.Project.PointDataSet.AreasDataTab.Rows.Add(DataRow)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' LoadDataByAreaId refills AreasDataTab, and the first row is taken as this area. With no rows
    ''' a message is shown and DataRow is left unset, so later Load or UpdateRow calls fail inside
    ''' their own Catch.
    ''' </summary>
    Public Sub New(ByVal Project As Project, ByVal AreaId As Guid)
        Try
            Me.Project = Project
            ConnectData = Project.ConnectData
            Me.AreaId = AreaId

            Me.Project.PointDataSet.LoadDataByAreaId(AreaId, False)

            If Not (IsNothing(Me.Project.PointDataSet.AreasDataTab)) AndAlso (Me.Project.PointDataSet.AreasDataTab.Rows.Count > 0) Then
                DataRow = Me.Project.PointDataSet.AreasDataTab.Rows(0)
                Load(DataRow)
            Else
                MsgBox("Error loading area")
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the other area's column values into this row; how OverwriteIfNull is handled is left
    ''' to CopyDataRow. Reloading afterwards brings the properties and the vertex list in line with
    ''' the copied row.
    ''' </summary>
    Public Sub Copy(ByVal Area As Area, Optional ByVal OverwriteIfNull As Boolean = False)
        Try
            DBUtilities.dbMisc.CopyDataRow(Area.DataRow, Me.DataRow, OverwriteIfNull)
            Load(Me.DataRow)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the other setters, this one writes the row column as well as the property, so no
    ''' UpdateRow is needed for this value.
    ''' </summary>
    Public Sub SetDataSource(ByVal DataSourceId As Guid)
        Try
            Me.DataSourceId = DataSourceId
            Me.DataRow("DataSourceId") = DataSourceId
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' nz replaces a DBNull column with the default given beside it: Guid.Empty for ids, "" for
    ''' text, -999 for the projection and the bounds, and False for flags.
    ''' </summary>
    Public Overloads Sub Load(ByVal DataRow As DataRow)
        Try
            ProjectId = nz(DataRow.Item("ProjectId"), Guid.Empty)
            AreaId = nz(DataRow.Item("AreaId"), Guid.Empty)
            AreaName = nz(DataRow.Item("Area"), "")
            change(AreaName, vbNewLine, "")
            change(AreaName, vbCr, "")
            change(AreaName, vbLf, "")
            change(AreaName, vbTab, "")
            Description = nz(DataRow.Item("Description"), "")
            Projection = nz(DataRow.Item("Projection"), -999)
            XMin = nz(DataRow.Item("XMin"), -999)
            YMin = nz(DataRow.Item("YMin"), -999)
            XMax = nz(DataRow.Item("XMax"), -999)
            YMax = nz(DataRow.Item("YMax"), -999)
            sAreaId = nz(DataRow.Item("sAreaId"), Guid.Empty)
            PhaseId = nz(DataRow.Item("PhaseId"), Guid.Empty)
            SelectionId = nz(DataRow.Item("SelectionId"), Guid.Empty)
            Primary = nz(DataRow.Item("Primary"), False)
            ProjectPointsOnly = nz(DataRow.Item("ProjectPointsOnly"), False)
            Overwrite = nz(DataRow.Item("Overwrite"), False)
            DBId2 = nz(DataRow.Item("DBId2"), Guid.Empty)
            DrawingId = nz(DataRow.Item("DrawingId"), Guid.Empty)
            Report = nz(DataRow.Item("Report"), "")
            Enclosure = nz(DataRow.Item("Enclosure"), "")
            Wkt = nz(DataRow.Item("Wkt"), "")
            Active = nz(DataRow.Item("Active"), False)
            DataSourceId = nz(DataRow.Item("DataSourceId"), Guid.Empty)

            ' The list is cleared first, so loading again (as Copy does) does not double the vertices.
            AreaVertices.Clear()
            ' Vertices come through the data set relation named "AreaVertices", so that relation
            ' must exist on the areas table.
            For Each ChildRow In DataRow.GetChildRows("AreaVertices")
                AreaVertices.Add(New AreaVertex(Me, ChildRow))
            Next
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Writes only the two key columns and leaves the other columns as they are.
    ''' </summary>
    Public Sub UpdateRowKeys()
        Try
            DataRow("ProjectId") = nulv(ProjectId, Guid.Empty)
            DataRow("AreaId") = nulv(AreaId, Guid.Empty)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Writes every mirrored property back, using nulv with the same defaults that Load uses for
    ''' nulls. The Boolean flags are stored directly.
    ''' </summary>
    Public Overloads Sub UpdateRow()
        Try
            DataRow("ProjectId") = nulv(ProjectId, Guid.Empty)
            DataRow("AreaId") = nulv(AreaId, Guid.Empty)
            DataRow("Area") = nulv(AreaName, "")
            DataRow("Description") = nulv(Description, "")
            DataRow("Projection") = nulv(Projection, -999)
            DataRow("XMin") = nulv(XMin, -999)
            DataRow("YMin") = nulv(YMin, -999)
            DataRow("XMax") = nulv(XMax, -999)
            DataRow("YMax") = nulv(YMax, -999)
            DataRow("sAreaId") = nulv(sAreaId, Guid.Empty)
            DataRow("PhaseId") = nulv(PhaseId, Guid.Empty)
            DataRow("SelectionId") = nulv(SelectionId, Guid.Empty)
            DataRow("Primary") = Primary
            DataRow("ProjectPointsOnly") = ProjectPointsOnly
            DataRow("Overwrite") = Overwrite
            DataRow("DBId2") = nulv(DBId2, Guid.Empty)
            DataRow("DrawingId") = nulv(DrawingId, Guid.Empty)
            DataRow("Report") = nulv(Report, "")
            DataRow("Enclosure") = nulv(Enclosure, "")
            DataRow("Wkt") = nulv(Wkt, "")
            DataRow("Active") = Active
            DataRow("DataSourceId") = nulv(DataSourceId, Guid.Empty)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Saves the whole PointDataSet, so any other pending changes in it are saved too. There is no
    ''' Try here, so errors reach the caller.
    ''' </summary>
    Public Overloads Sub Save()
        UpdateRow()
        Me.Project.PointDataSet.Save(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Only marks the row as deleted; the row is removed from the database when the data set is
    ''' next saved.
    ''' </summary>
    Public Overloads Sub Delete()
        Try
            DataRow.Delete()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a single-ring WKT polygon from the vertices in list order, or from the bounding box
    ''' when there are no vertices.
    ''' </summary>
    Public Sub UpdateWKT()
        Dim I As Integer = 0

        Try
            Dim WktSB As New System.Text.StringBuilder

            If AreaVertices.Count > 0 Then
                WktSB.Append("POLYGON ((")

                For Each AreaVertex In AreaVertices
                    I += 1
                    ' Str always uses a period as the decimal separator and puts a leading space
                    ' before non-negative numbers. Vertices (1,2) and (3,4) give "POLYGON (( 1  2,
                    ' 3  4))".
                    Dim Temp As String = Str(AreaVertex.X) & " " & Str(AreaVertex.Y)
                    If I > 1 Then Temp = ", " & Temp
                    WktSB.Append(Temp)
                Next

                WktSB.Append("))")
                Wkt = WktSB.ToString

            Else
                ' With no vertices the ring runs from corner (XMin,YMin) through (XMin,YMax),
                ' (XMax,YMax) and (XMax,YMin), then back to the start, so it is closed.
                WktSB.Append("POLYGON ((")
                WktSB.Append(Str(XMin) & " " & Str(YMin) & ", ")
                WktSB.Append(Str(XMin) & " " & Str(YMax) & ", ")
                WktSB.Append(Str(XMax) & " " & Str(YMax) & ", ")
                WktSB.Append(Str(XMax) & " " & Str(YMin) & ", ")
                WktSB.Append(Str(XMin) & " " & Str(YMin))
                WktSB.Append("))")

                Wkt = WktSB.ToString

            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Parses Wkt into vertices; an empty Wkt leaves everything unchanged.
    ''' </summary>
    Public Sub UpdateCoordinates()
        Dim I As Integer = 0

        Try
            If Wkt <> "" Then
                ' The buffers hold coordinate indices 0 to 5000 and ring-start indices 0 to 50.
                Dim Coord(5000) As System.Windows.Point
                Dim InnerIndex(50) As Integer
                Dim CoordIndex As Integer

                ' The bounds are passed as arguments here, and the UpdateRow call that follows
                ' writes whatever values they then hold.
                ProjectionUtilities.Convert.WKT.WKTParse(Wkt, Coord, InnerIndex, CoordIndex, XMin, YMin, XMax, YMax)

                UpdateRow()

                For I = 0 To CoordIndex - 1
                    Dim Count1 As Integer = InnerIndex(I)
                    Dim Count2 As Integer = InnerIndex(I + 1) - 1

                    For J = Count1 To Count2
                        AreaVertices.Add(New AreaVertex(Me, J, Coord(J).X, Coord(J).Y))
                    Next
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Recomputes the bounding box from the vertices. With an empty list the box stays at +9e9 for
    ''' the minimums and -9e9 for the maximums, so each minimum is larger than its maximum.
    ''' </summary>
    Public Sub UpdateMinMax()
        Try
            XMin = 9000000000
            YMin = 9000000000
            XMax = -9000000000
            YMax = -9000000000

            For Each AreaVertex In AreaVertices
                If AreaVertex.X < XMin Then XMin = AreaVertex.X
                If AreaVertex.Y < YMin Then YMin = AreaVertex.Y
                If AreaVertex.X > XMax Then XMax = AreaVertex.X
                If AreaVertex.Y > YMax Then YMax = AreaVertex.Y
            Next
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Tiles the box with square child areas of side Width, starting at (XMin, YMin). The last row
    ''' and column can extend past XMax and YMax because each tile is a full Width wide. Each child
    ''' then tiles itself at half the width.
    ''' </summary>
    Public Sub UpdateTree(Optional ByVal Level As Integer = 0, Optional ByVal Width As Double = 1000)
        Dim X As Double
        Dim Y As Double
        Dim X2 As Double
        Dim Y2 As Double

        Try
            X = XMin
            Y = YMin
            X2 = XMin
            Y2 = YMin
            ' With the defaults, level 1 blocks are 1000 wide, level 2 blocks 500 and level 3
            ' blocks 250. Blocks 250 wide are not split again because of the Width > 250 test.
            Level += 1

            Do Until X >= XMax
                Y = YMin
                X2 = X + Width

                Do Until Y >= YMax
                    Y2 = Y + Width

                    ' At level 1, width 1000 and corner (0,0) the name is "Block 1 1000 0 0"; the
                    ' "0" format rounds X and Y to whole numbers.
                    Dim AreaName As String = "Block " & Format(Level, "0") & " " & Format(Width, "0000") & " " & Format(X, "0") & " " & Format(Y, "0")
                    ' The constructor adds each block's row to the areas table. Only level 1
                    ' blocks are active, and sAreaId links each block to its parent.
                    Dim Area As New Area(Project, AreaName, X, Y, X2, Y2)
                    Area.sAreaId = AreaId
                    Area.Active = (Level = 1)
                    Area.UpdateWKT()
                    Area.UpdateRow()
                    If Width > 250 Then
                        Area.UpdateTree(Level, Width / 2)
                    End If
                    Y = Y2
                Loop

                X = X2
            Loop
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Selects the points inside this area. A database query filters by bounding box, then
    ''' ChPolygon tests the points against the vertex polygon, and the PointIds of the matches are
    ''' stored in the Selection.
    ''' </summary>
    Public Sub Search(Optional ByVal ParentForm As Object = Nothing)
        Dim DT As System.Data.DataTable
        Dim DR As DataRow
        Dim J, K As Integer
        Dim X, Y As Double
        Dim X2(1000), Y2(1000) As Double
        Dim Condition As String = ""
        Dim Msg As String = ""

        Try
            If IsNothing(Me.Selection) Then
                Me.Selection = New Selection(Me.Project, AreaName)
                Me.SelectionId = Me.Selection.SelectionId
                UpdateRow()
            End If

            If Overwrite Then
                For Each Sid In Me.Selection.SelectionIds
                    Sid.Delete()
                Next
                Me.Selection.SelectionIds.Clear()
            End If

            J = 0

            ' The vertices are copied in Sequence order into X2 and Y2, and J counts them; the
            ' arrays hold indices 0 to 1000.
            For Each vertex In AreaVertices.OrderBy(Function(AreaVertex) AreaVertex.Sequence)
                X2(J) = vertex.X
                Y2(J) = vertex.Y
                J += 1
            Next

            ' Pass 1 uses DB1, or the project's own connection when DB1 is Nothing. Pass 2 uses
            ' DB2 only if DB2 and its connection are set.
            For K = 1 To 2
                Dim CDB As String = ""
                Dim C As String = ""

                If K = 1 Then
                    If IsNothing(DB1) Then
                        CDB = "GeoGIS2020"
                        C = Me.Project.PointDataSet.ConnectData
                    ElseIf Not IsNothing(DB1) AndAlso Not IsNothing(DB1.DBConnect) Then
                        CDB = DB1.DBFormat.DBFormat
                        C = DB1.DBConnect
                    Else
                        Continue For
                    End If
                Else
                    If Not IsNothing(DB2) AndAlso Not IsNothing(DB2.DBConnect) Then
                        CDB = DB2.DBFormat.DBFormat
                        C = DB2.DBConnect
                    Else
                        Continue For
                    End If
                End If

                ' For Primary with box 0 to 10 and no projection, the query becomes "SELECT * FROM
                ' Points WHERE x1 BETWEEN  0 AND  10 AND y1 BETWEEN  0 AND  10". BETWEEN includes
                ' the edges.
                Condition = "SELECT * FROM Points WHERE"

                If ProjectPointsOnly Then
                    Condition = Condition & " ProjectId = '{" & Me.ProjectId.ToString & "}' AND"
                End If

                If Primary Then
                    Condition = Condition & " x1 BETWEEN " & Str(XMin) & " AND " & Str(XMax) & " AND y1 BETWEEN " & Str(YMin) & " AND " & Str(YMax)

                    If Projection > 0 Then
                        Condition = Condition & " AND Projection1 = " & Str(Projection)
                    End If
                Else
                    Condition = Condition & " x2 BETWEEN " & Str(XMin) & " AND " & Str(XMax) & " AND y2 BETWEEN " & Str(YMin) & " AND " & Str(YMax)

                    If Projection > 0 Then
                        Condition = Condition & " AND Projection2 = " & Str(Projection)
                    End If
                End If

                DT = New DBUtilities.dbTable(C, Condition, "", True, False, Msg, Nothing).DataTable

                For Each DR In DT.Rows
                    If Primary Then
                        ' A null coordinate becomes -1 before the polygon test.
                        X = nz(DR("X1"), -1)
                        Y = nz(DR("Y1"), -1)
                    Else
                        X = nz(DR("X2"), -1)
                        Y = nz(DR("Y2"), -1)
                    End If

                    ' With no vertices (J = 0) the bounding box query alone decides. Otherwise
                    ' ChPolygon also tests the point against the polygon.
                    If (J = 0 OrElse ChPolygon(X2, Y2, J, X, Y, 0)) Then
                        ' The search by PointId keeps a point found in both sources, or found
                        ' again when Overwrite is off, from being added twice.
                        Dim SelectionId As SelectionId = Me.Selection.SelectionIds.Find(PointUtilities.SelectionId.FindById(DR("PointId")))

                        If IsNothing(SelectionId) Then
                            SelectionId = New SelectionId(Me.Selection, DR("PointId"))
                            Me.Selection.SelectionIds.Add(SelectionId)
                        End If
                    End If
                Next
            Next

            Me.Selection.Save()
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' ParentForm is late-bound, so Msg and ProgressEnd are looked up at run time. This
            ' block runs even when the search failed.
            If Not IsNothing(ParentForm) Then
                ParentForm.Msg.Text = "Finished ..."
                ParentForm.ProgressEnd()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns a predicate for List.Find that matches an area by exact AreaId.
    ''' </summary>
    Public Shared Function FindByAreaId(ByVal AreaId As Guid) As Predicate(Of Area)
        FindByAreaId = Function(Area2) AreaId = Area2.AreaId
    End Function
    ''' <summary>
    ''' Both names are trimmed, and Option Compare Text makes the match ignore case, so "area01 "
    ''' matches "Area01".
    ''' </summary>
    Public Shared Function FindByArea(ByVal Area As String) As Predicate(Of Area)
        FindByArea = Function(Area2) Trim(Area) = Trim(Area2.AreaName)
    End Function
End Class
