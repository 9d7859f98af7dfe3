Imports Utilities

''' <summary>
''' The project's Areas, AreaVertices and Points tables, each read through DBUtilities.dbTable
''' so that Save writes them back. The relation "AreaVertices" joins each area to its vertices.
''' </summary>
Public Class PointDataSet
    Inherits DataSet

    Public ConnectData As String
    Public AreasDataTab As DataTable
    Dim AreasTable As DBUtilities.dbTable
    Dim AreaVerticesTable As DBUtilities.dbTable
    Dim PointsTable As DBUtilities.dbTable

    ''' <summary>
    ''' Reads the project's areas, their vertices and its points; every one in the database when
    ''' ProjectId is Guid.Empty.
    ''' </summary>
    Public Sub New(ByVal ConnectData As String, ByVal ProjectId As Guid)
        Const InProject As String = " WHERE @ProjectId IS NULL OR ProjectId = @ProjectId"
        Try
            Me.ConnectData = ConnectData
            Dim Parameters As New Dictionary(Of String, Object) From {{"@ProjectId", nulv(ProjectId, Guid.Empty)}}

            AreasTable = Read("SELECT * FROM Areas" & InProject, "Areas", Parameters)
            AreaVerticesTable = Read("SELECT * FROM AreaVertices WHERE AreaId IN (SELECT AreaId FROM Areas" & InProject & ")", "AreaVertices", Parameters)
            PointsTable = Read("SELECT * FROM Points" & InProject, "Points", Parameters)

            AreasDataTab = AreasTable.DataTable
            Tables.Add(AreasDataTab)
            Tables.Add(AreaVerticesTable.DataTable)
            Tables.Add(PointsTable.DataTable)
            Relations.Add("AreaVertices", AreasDataTab.Columns("AreaId"), Tables("AreaVertices").Columns("AreaId"))
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the area and its vertices into the tables. Without Append they replace what the
    ''' tables held, so AreasDataTab.Rows(0) is the area.
    ''' </summary>
    Public Sub LoadDataByAreaId(ByVal AreaId As Guid, ByVal Append As Boolean)
        Try
            Dim Parameters As New Dictionary(Of String, Object) From {{"@AreaId", AreaId}}
            Dim Areas = Read("SELECT * FROM Areas WHERE AreaId = @AreaId", "Areas", Parameters)
            Dim AreaVertices = Read("SELECT * FROM AreaVertices WHERE AreaId = @AreaId", "AreaVertices", Parameters)

            If Not Append Then
                Tables("AreaVertices").Clear()
                AreasDataTab.Clear()
            End If
            AreasDataTab.Merge(Areas.DataTable)
            Tables("AreaVertices").Merge(AreaVertices.DataTable)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the added, changed and deleted rows of every table to the database. ParentForm is
    ''' taken as the callers pass it; nothing here reports progress.
    ''' </summary>
    Public Overloads Sub Save(ByRef ErrMsg As String, ByVal ParentForm As Object)
        AreasTable.Save(ErrMsg)
        AreaVerticesTable.Save(ErrMsg)
        PointsTable.Save(ErrMsg)
        If ErrMsg <> "" Then MsgBox(ErrMsg)
    End Sub
    Private Function Read(ByVal SQL As String, ByVal TableName As String, ByVal Parameters As Dictionary(Of String, Object)) As DBUtilities.dbTable
        Dim ErrMsg As String = ""

        Read = New DBUtilities.dbTable(ConnectData, SQL, TableName, True, False, ErrMsg, Parameters)
        If ErrMsg <> "" Then MsgBox(ErrMsg)
    End Function
End Class
