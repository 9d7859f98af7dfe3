''' <summary>
''' Wraps one row of the SelectionIds table: a point of a selection.
''' </summary>
Public Class SelectionId
    Inherits PointObject

    Public Selection As Selection
    Public _PointId As Guid
    Public Property PointId As Guid
        Get
            PointId = _PointId
        End Get
        Set
            _PointId = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds a row for the point to the selection's SelectionIds table.
    ''' </summary>
    Public Sub New(ByVal Selection As Selection, ByVal PointId As Guid)
        Try
            Me.Selection = Selection
            Me.PointId = PointId
            DataRow = Selection.SelectionIdsDataTab.NewRow
            DataRow("SelectionId") = Selection.SelectionId
            DataRow("PointId") = PointId
            Selection.SelectionIdsDataTab.Rows.Add(DataRow)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    Public Sub Delete()
        Try
            DataRow.Delete()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    Public Shared Function FindById(ByVal PointId As Guid) As Predicate(Of SelectionId)
        FindById = Function(SelectionId2) PointId = SelectionId2.PointId
    End Function
End Class
