Imports Utilities

''' <summary>
''' Wraps one row of the AreaVertices table: a corner of its area's polygon.
''' </summary>
Public Class AreaVertex
    Inherits PointObject

    ''' <summary>
    ''' The second constructor reads Area.Project and Area.AreaId from this area, so the area must
    ''' be set up before its vertices.
    ''' </summary>
    Public Area As Area
    ''' <summary>
    ''' Counted from 0 over all rings; the tests expect 0 to 8 for a five-point shell followed by a
    ''' four-point hole.
    ''' </summary>
    Public _Sequence As Integer
    Public Property Sequence As Integer
        Get
            Sequence = _Sequence
        End Get
        Set
            _Sequence = Value
        End Set
    End Property
    Public _X As Double
    Public Property X As Double
        Get
            X = _X
        End Get
        Set
            _X = Value
        End Set
    End Property
    Public _Y As Double
    Public Property Y As Double
        Get
            Y = _Y
        End Get
        Set
            _Y = Value
        End Set
    End Property

    ''' <summary>
    ''' Wraps an existing row without adding one; a null X or Y reads as -999.
    ''' </summary>
    Public Sub New(ByVal Area As Area, ByVal DataRow As DataRow)
        Try
            Me.Area = Area
            Me.DataRow = DataRow

            Sequence = nz(DataRow.Item("Sequence"), -999)
            X = nz(DataRow.Item("X"), -999)
            Y = nz(DataRow.Item("Y"), -999)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a new row to the AreaVertices table, with its own AreaVertexId and the area's AreaId.
    ''' </summary>
    Public Sub New(ByVal Area As Area, ByVal Sequence As Integer, ByVal X As Double, ByVal Y As Double)
        Try
            Me.Area = Area
            Me.Sequence = Sequence
            Me.X = X
            Me.Y = Y

            ' The row goes into the project's shared AreaVertices table, where its AreaId ties it
            ' to the area through the data set's relation.
            DataRow = Area.Project.PointDataSet.Tables("AreaVertices").NewRow
            DataRow("AreaVertexId") = Guid.NewGuid
            DataRow("AreaId") = Area.AreaId
            DataRow("Sequence") = Sequence
            DataRow("X") = X
            DataRow("Y") = Y

            ' The row is now marked Added, so the next PointDataSet.Save inserts it.
            Area.Project.PointDataSet.Tables("AreaVertices").Rows.Add(DataRow)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
End Class
