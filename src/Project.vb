''' <summary>
''' One project of the database: its point data set, its areas and its points. ProjectId
''' Guid.Empty takes every area and point in the database.
''' </summary>
Public Class Project
    Public ConnectData As String
    Public _ProjectId As Guid
    Public Property ProjectId As Guid
        Get
            ProjectId = _ProjectId
        End Get
        Set
            _ProjectId = Value
        End Set
    End Property
    Public PointDataSet As PointDataSet
    Public Areas As New List(Of Area)
    Public Points As New List(Of Point)

    Public Sub New(ByVal ConnectData As String, Optional ByVal ProjectId As Guid = Nothing)
        Try
            Me.ConnectData = ConnectData
            Me.ProjectId = ProjectId

            PointDataSet = New PointDataSet(ConnectData, ProjectId)

            For Each Row As DataRow In PointDataSet.AreasDataTab.Rows
                Areas.Add(New Area(Me, Row))
            Next
            For Each Row As DataRow In PointDataSet.Tables("Points").Rows
                Points.Add(New Point(Row))
            Next
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
End Class
