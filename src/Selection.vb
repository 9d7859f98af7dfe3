Imports Utilities

''' <summary>
''' Wraps one row of the Selections table, with the points that it holds (its SelectionIds
''' rows). Save writes both to the database.
''' </summary>
Public Class Selection
    Inherits PointObject

    Public Project As Project
    Public _SelectionId As Guid
    Public Property SelectionId As Guid
        Get
            SelectionId = _SelectionId
        End Get
        Set
            _SelectionId = Value
        End Set
    End Property
    Public SelectionIds As New List(Of SelectionId)
    Public SelectionIdsDataTab As DataTable
    Dim SelectionsTable As DBUtilities.dbTable
    Dim SelectionIdsTable As DBUtilities.dbTable

    ''' <summary>
    ''' A new selection in the project, named Name, with a new SelectionId.
    ''' </summary>
    Public Sub New(ByVal Project As Project, ByVal Name As String)
        Dim ErrMsg As String = ""

        Try
            Me.Project = Project
            SelectionId = Guid.NewGuid

            ' Only the columns are read: a new selection has no rows yet.
            SelectionsTable = New DBUtilities.dbTable(Project.ConnectData, "SELECT * FROM Selections", "Selections", False, False, ErrMsg)
            SelectionIdsTable = New DBUtilities.dbTable(Project.ConnectData, "SELECT * FROM SelectionIds", "SelectionIds", False, False, ErrMsg)
            If ErrMsg <> "" Then
                MsgBox(ErrMsg)
                Exit Sub
            End If
            SelectionIdsDataTab = SelectionIdsTable.DataTable

            DataRow = SelectionsTable.DataTable.NewRow
            DataRow("SelectionId") = SelectionId
            DataRow("ProjectId") = nulv(Project.ProjectId, Guid.Empty)
            DataRow("Selection") = Name
            SelectionsTable.DataTable.Rows.Add(DataRow)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the selection row and its added and deleted SelectionIds rows to the database.
    ''' </summary>
    Public Sub Save()
        Dim ErrMsg As String = ""

        SelectionsTable.Save(ErrMsg)
        SelectionIdsTable.Save(ErrMsg)
        If ErrMsg <> "" Then MsgBox(ErrMsg)
    End Sub
End Class
