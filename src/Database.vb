' Holds the single settings row of the DB table, reached either through a supplied DataRow or by
' opening the table with a connection string. In the second case it creates and saves a row with a
' fresh DatabaseId when the table is empty. Load copies each present column into the properties
' with null defaults, and UpdateRow writes them back to the same DataRow without saving it.
' UpdateProject walks every point of the project so that its primary coordinate uses this
' database's Projection, refreshes longitude and latitude, and saves all point rows in one call.
Imports Utilities.Strings
Imports Utilities.Arrays
Imports Utilities.Times
Imports Utilities.PC

Public Class Database
    Inherits PointObject

    ''' <summary>
    ''' Connection string for the table opened here and for the Project and ProjectionList built in
    ''' UpdateProject; only the string constructor assigns it.
    ''' </summary>
    Public ConnectData As String
    ''' <summary>
    ''' Passed to both Transformation objects in UpdateProject; nothing in this class assigns it.
    ''' </summary>
    Public Path As String

    ''' <summary>
    ''' Only the string constructor assigns this, so it stays Nothing for objects built from a
    ''' DataRow.
    ''' </summary>
    Dim DTable As DBUtilities.dbTable
    ''' <summary>
    ''' Table that owns DataRow; Load and UpdateRow test column presence against it so missing
    ''' columns are skipped rather than raising errors.
    ''' </summary>
    Dim DTab As DataTable

    Public _DatabaseId As Guid
    Public _Description As String
    Public _DBVersion As String
    ''' <summary>
    ''' Receives -999 when the column is null, the same marker UpdateProject treats as an unknown
    ''' projection or coordinate.
    ''' </summary>
    Public _Projection As Long
    Public _ReOrder As Boolean
    Public _UpdateSecondary As Boolean
    Public _UpdateLatLon As Boolean
    Public _UpdateGeom As Boolean
    Public _UpdateWKT As Boolean
    Public _ACodes As String
    Public _CreatedByUserId As Guid
    Public _CreatedDate As Date
    Public _UpdateByUserId As Guid
    Public _UpdateDate As Date

    Public Property DatabaseId As Guid
        Get
            Return _DatabaseId
        End Get
        Set(value As Guid)
            _DatabaseId = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property

    Public Property DBVersion As String
        Get
            Return _DBVersion
        End Get
        Set(value As String)
            _DBVersion = value
        End Set
    End Property

    Public Property Projection As Long
        Get
            Return _Projection
        End Get
        Set(value As Long)
            _Projection = value
        End Set
    End Property

    Public Property ReOrder As Boolean
        Get
            Return _ReOrder
        End Get
        Set(value As Boolean)
            _ReOrder = value
        End Set
    End Property

    Public Property UpdateSecondary As Boolean
        Get
            Return _UpdateSecondary
        End Get
        Set(value As Boolean)
            _UpdateSecondary = value
        End Set
    End Property

    Public Property UpdateLatLon As Boolean
        Get
            Return _UpdateLatLon
        End Get
        Set(value As Boolean)
            _UpdateLatLon = value
        End Set
    End Property

    Public Property UpdateGeom As Boolean
        Get
            Return _UpdateGeom
        End Get
        Set(value As Boolean)
            _UpdateGeom = value
        End Set
    End Property

    Public Property UpdateWKT As Boolean
        Get
            Return _UpdateWKT
        End Get
        Set(value As Boolean)
            _UpdateWKT = value
        End Set
    End Property

    Public Property ACodes As String
        Get
            Return _ACodes
        End Get
        Set(value As String)
            _ACodes = value
        End Set
    End Property

    Public Property CreatedByUserId As Guid
        Get
            Return _CreatedByUserId
        End Get
        Set(value As Guid)
            _CreatedByUserId = value
        End Set
    End Property

    Public Property CreatedDate As Date
        Get
            Return _CreatedDate
        End Get
        Set(value As Date)
            _CreatedDate = value
        End Set
    End Property

    Public Property UpdateByUserId As Guid
        Get
            Return _UpdateByUserId
        End Get
        Set(value As Guid)
            _UpdateByUserId = value
        End Set
    End Property

    Public Property UpdateDate As Date
        Get
            Return _UpdateDate
        End Get
        Set(value As Date)
            _UpdateDate = value
        End Set
    End Property

    ''' <summary>
    ''' Takes the row's own table as DTab; any failure is shown in a message box and leaves the
    ''' object partly loaded.
    ''' </summary>
    Sub New(DataRow As DataRow) 'Load from database data row (DataRow)

        Try
            Me.DataRow = DataRow
            DTab = DataRow.Table
            Load()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

    Sub New(ConnectData As String) 'Create new or use existing single row table

        Dim ErrMsg As String = ""
        Try
            Me.ConnectData = ConnectData
            ' The TOP 1 query returns at most one row; dbTable reports problems through ErrMsg
            ' rather than by throwing.
            DTable = New DBUtilities.dbTable(ConnectData, "SELECT TOP 1 DB.* FROM DB", "DB", True, False, ErrMsg)
            DTab = DTable.DataTable
            If ErrMsg <> "" Then
                MsgBox(ErrMsg)
                Exit Sub
            End If

            ' An empty table gets a new row whose only set value is a new DatabaseId; saving at
            ' once means later constructions find and reuse that row.
            If DTable.RowCount = 0 Then
                DataRow = DTab.NewRow
                DataRow("DatabaseId") = Guid.NewGuid()
                DTab.Rows.Add(DataRow)
                DTable.Save(ErrMsg)
                If ErrMsg <> "" Then
                    MsgBox(ErrMsg)
                    Exit Sub
                End If

            Else
                ' Only the first row is used even if the table holds more.
                DataRow = DTab.Rows(0)
            End If
            Load()

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' nz substitutes the given default for a null value, so a null Projection becomes -999 and
    ''' null dates become 1/1/1900; a column absent from the table leaves the property at its type
    ''' default instead (Projection 0, Guid.Empty, False, Nothing).
    ''' </summary>
    Private Sub Load()

        Try
            If DTab.Columns.Contains("DatabaseId") Then DatabaseId = nz(DataRow("DatabaseId"), Guid.Empty)
            If DTab.Columns.Contains("Description") Then Description = nz(DataRow("Description"), "")
            If DTab.Columns.Contains("DBVersion") Then DBVersion = nz(DataRow("DBVersion"), "")
            If DTab.Columns.Contains("Projection") Then Projection = nz(DataRow("Projection"), -999)
            If DTab.Columns.Contains("ReOrder") Then ReOrder = nz(DataRow("ReOrder"), False)
            If DTab.Columns.Contains("UpdateSecondary") Then UpdateSecondary = nz(DataRow("UpdateSecondary"), False)
            If DTab.Columns.Contains("UpdateLatLon") Then UpdateLatLon = nz(DataRow("UpdateLatLon"), False)
            If DTab.Columns.Contains("UpdateGeom") Then UpdateGeom = nz(DataRow("UpdateGeom"), False)
            If DTab.Columns.Contains("UpdateWKT") Then UpdateWKT = nz(DataRow("UpdateWKT"), False)
            If DTab.Columns.Contains("ACodes") Then ACodes = nz(DataRow("ACodes"), "")
            If DTab.Columns.Contains("CreatedByUserId") Then CreatedByUserId = nz(DataRow("CreatedByUserId"), Guid.Empty)
            If DTab.Columns.Contains("CreatedDate") Then CreatedDate = nz(DataRow("CreatedDate"), #1/1/1900#)
            If DTab.Columns.Contains("UpdateByUserId") Then UpdateByUserId = nz(DataRow("UpdateByUserId"), Guid.Empty)
            If DTab.Columns.Contains("UpdateDate") Then UpdateDate = nz(DataRow("UpdateDate"), #1/1/1900#)

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Mirror of Load that changes only the in-memory DataRow; nothing here saves it, so the caller
    ''' must save through the owning table.
    ''' </summary>
    Public Sub UpdateRow()

        Try
            If DTab.Columns.Contains("DatabaseId") Then DataRow("DatabaseId") = nulv(DatabaseId, Guid.Empty)
            If DTab.Columns.Contains("Description") Then DataRow("Description") = nulv(Description, "")
            If DTab.Columns.Contains("DBVersion") Then DataRow("DBVersion") = nulv(DBVersion, "")
            If DTab.Columns.Contains("Projection") Then DataRow("Projection") = nulv(Projection, -999)
            If DTab.Columns.Contains("ReOrder") Then DataRow("ReOrder") = ReOrder
            If DTab.Columns.Contains("UpdateSecondary") Then DataRow("UpdateSecondary") = UpdateSecondary
            If DTab.Columns.Contains("UpdateLatLon") Then DataRow("UpdateLatLon") = UpdateLatLon
            If DTab.Columns.Contains("UpdateGeom") Then DataRow("UpdateGeom") = UpdateGeom
            If DTab.Columns.Contains("UpdateWKT") Then DataRow("UpdateWKT") = UpdateWKT
            If DTab.Columns.Contains("ACodes") Then DataRow("ACodes") = nulv(ACodes, "")
            If DTab.Columns.Contains("CreatedByUserId") Then DataRow("CreatedByUserId") = nulv(CreatedByUserId, Guid.Empty)
            If DTab.Columns.Contains("CreatedDate") Then DataRow("CreatedDate") = nulv(CreatedDate, #1/1/1900#)
            If DTab.Columns.Contains("UpdateByUserId") Then DataRow("UpdateByUserId") = nulv(UpdateByUserId, Guid.Empty)
            If DTab.Columns.Contains("UpdateDate") Then DataRow("UpdateDate") = nulv(UpdateDate, #1/1/1900#)

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

    Public Sub UpdateProject()

        ' Project loads every point from the same connection; the loop edits them in memory until
        ' the single save at the end.
        Dim PointList As New Project(ConnectData) 'Get full point list
        Dim SPt As Point
        Dim ToProj As Integer
        Dim ToX As Double
        Dim ToY As Double
        Dim ToMethod As String
        Dim ToSource As String
        Dim ToQuality As String
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
        Dim PL As ProjectionUtilities.ProjectionList
        Dim TR As ProjectionUtilities.Transformation
        Dim TR_LL As ProjectionUtilities.Transformation
        Dim ErrMsg As String = ""
        Dim Changed As Boolean = False
        Try
            PL = New ProjectionUtilities.ProjectionList(ConnectData)
            TR = New ProjectionUtilities.Transformation(PL, Projection, Path)
            ' Second transformation targets 4326, the WGS 84 geographic code, and is used only to
            ' refresh Longitude and Latitude.
            TR_LL = New ProjectionUtilities.Transformation(PL, 4326, Path)
            For Each SPt In PointList.Points
                Changed = False
                ' First case: the primary coordinate is already in the target projection with both
                ' values known, so nothing is swapped.
                If SPt.Projection1 = Projection AndAlso SPt.X1 <> -999 AndAlso SPt.Y1 <> -999 Then
                    ' Primary coordinate is correct
                ElseIf SPt.Projection2 = Projection AndAlso SPt.X2 <> -999 AndAlso SPt.Y2 <> -999 Then
                    ' Second case: the secondary coordinate is in the target projection, so all
                    ' six primary and secondary fields are swapped, keeping the old primary as the
                    ' secondary rather than discarding it.
                    ToProj = SPt.Projection1
                    ToX = SPt.X1
                    ToY = SPt.Y1
                    ToMethod = SPt.CoordinateMethod1
                    ToSource = SPt.CoordinateSource1
                    ToQuality = SPt.CoordinateQuality1
                    SPt.Projection1 = SPt.Projection2
                    SPt.X1 = SPt.X2
                    SPt.Y1 = SPt.Y2
                    SPt.CoordinateMethod1 = SPt.CoordinateMethod2
                    SPt.CoordinateSource1 = SPt.CoordinateSource2
                    SPt.CoordinateQuality1 = SPt.CoordinateQuality2
                    SPt.Projection2 = ToProj
                    SPt.X2 = ToX
                    SPt.Y2 = ToY
                    SPt.CoordinateMethod2 = ToMethod
                    SPt.CoordinateSource2 = ToSource
                    SPt.CoordinateQuality2 = ToQuality
                    Changed = True
                End If
                ' A primary with a known but different projection is transformed; the old primary
                ' first moves into the secondary slot, while method, source and quality stay on
                ' the primary. Example: target P, primary in Q, secondary -999; afterwards
                ' secondary holds the Q values and primary holds P with the transformed X and Y.
                If SPt.Projection1 <> Projection AndAlso SPt.Projection1 <> -999 AndAlso SPt.X1 <> -999 AndAlso SPt.Y1 <> -999 Then
                    ' A failed transform leaves the point untouched; ErrMsg is not checked, and
                    ' the transformed Z is not stored.
                    If TR.Transform(SPt.Projection1, SPt.X1, SPt.Y1, SPt.Z1, X, Y, Z, ErrMsg) Then
                        SPt.Projection2 = SPt.Projection1
                        SPt.X2 = SPt.X1
                        SPt.Y2 = SPt.Y1
                        SPt.CoordinateMethod2 = SPt.CoordinateMethod1
                        SPt.CoordinateSource2 = SPt.CoordinateSource1
                        SPt.CoordinateQuality2 = SPt.CoordinateQuality1
                        SPt.Projection1 = Projection
                        SPt.X1 = X
                        SPt.Y1 = Y
                        Changed = True
                    End If
                ElseIf Not (SPt.Projection1 = Projection AndAlso SPt.X1 <> -999 AndAlso SPt.Y1 <> -999) AndAlso SPt.Projection2 <> -999 AndAlso SPt.X2 <> -999 AndAlso SPt.Y2 <> -999 Then
                    If TR.Transform(SPt.Projection2, SPt.X2, SPt.Y2, SPt.Z2, X, Y, Z, ErrMsg) Then
                        SPt.Projection1 = Projection
                        SPt.X1 = X
                        SPt.Y1 = Y
                        SPt.CoordinateMethod1 = SPt.CoordinateMethod2
                        SPt.CoordinateSource1 = SPt.CoordinateSource2
                        SPt.CoordinateQuality1 = SPt.CoordinateQuality2
                        Changed = True
                    End If
                End If
                ' Longitude and latitude are refreshed only for points whose primary ended up in
                ' the target projection; when that projection is itself 4326 the values are copied
                ' without transforming.
                If SPt.Projection1 = Projection AndAlso SPt.Projection1 = 4326 Then
                    If SPt.X1 <> SPt.Longitude OrElse SPt.Y1 <> SPt.Latitude Then
                        SPt.Longitude = SPt.X1
                        SPt.Latitude = SPt.Y1
                        Changed = True
                    End If
                ElseIf SPt.Projection1 = Projection Then
                    If TR_LL.Transform(SPt.Projection1, SPt.X1, SPt.Y1, SPt.Z1, X, Y, Z, ErrMsg) Then
                        ' Comparing before assigning keeps Changed false when the stored values
                        ' already match, so unchanged points are not rewritten.
                        If X <> SPt.Longitude OrElse Y <> SPt.Latitude Then
                            SPt.Longitude = X
                            SPt.Latitude = Y
                            Changed = True
                        End If
                    End If
                End If
                ' Only changed points copy their fields back into their rows.
                If Changed Then SPt.UpdateRow()
            Next
            ' One save covers every changed point; an exception inside the loop jumps past it, so
            ' edits made in memory are not stored.
            PointList.PointDataSet.Save(Nothing, Nothing)

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

End Class
