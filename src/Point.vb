Imports Utilities

''' <summary>
''' Wraps one row of the Points table: a primary and a secondary coordinate, each with its
''' projection, and the point's longitude and latitude.
''' </summary>
Public Class Point
    Inherits PointObject

    ''' <summary>
    ''' Projection code of X1, Y1 and Z1; the example program stores 4326 with X1 as longitude 15.0
    ''' and Y1 as latitude 45.0.
    ''' </summary>
    Public _Projection1 As Integer
    Public Property Projection1 As Integer
        Get
            Projection1 = _Projection1
        End Get
        Set
            _Projection1 = Value
        End Set
    End Property
    Public _X1 As Double
    Public Property X1 As Double
        Get
            X1 = _X1
        End Get
        Set
            _X1 = Value
        End Set
    End Property
    Public _Y1 As Double
    Public Property Y1 As Double
        Get
            Y1 = _Y1
        End Get
        Set
            _Y1 = Value
        End Set
    End Property
    Public _Z1 As Double
    Public Property Z1 As Double
        Get
            Z1 = _Z1
        End Get
        Set
            _Z1 = Value
        End Set
    End Property
    ''' <summary>
    ''' Projection code of the secondary X2, Y2 and Z2, kept apart from the primary one; the tests
    ''' store 4326 here with the primary pair swapped.
    ''' </summary>
    Public _Projection2 As Integer
    Public Property Projection2 As Integer
        Get
            Projection2 = _Projection2
        End Get
        Set
            _Projection2 = Value
        End Set
    End Property
    Public _X2 As Double
    Public Property X2 As Double
        Get
            X2 = _X2
        End Get
        Set
            _X2 = Value
        End Set
    End Property
    Public _Y2 As Double
    Public Property Y2 As Double
        Get
            Y2 = _Y2
        End Get
        Set
            _Y2 = Value
        End Set
    End Property
    Public _Z2 As Double
    Public Property Z2 As Double
        Get
            Z2 = _Z2
        End Get
        Set
            _Z2 = Value
        End Set
    End Property
    ''' <summary>
    ''' Longitude and Latitude are columns of their own; Load and UpdateRow only copy them and never
    ''' derive them from either coordinate.
    ''' </summary>
    Public _Longitude As Double
    Public Property Longitude As Double
        Get
            Longitude = _Longitude
        End Get
        Set
            _Longitude = Value
        End Set
    End Property
    Public _Latitude As Double
    Public Property Latitude As Double
        Get
            Latitude = _Latitude
        End Get
        Set
            _Latitude = Value
        End Set
    End Property
    ''' <summary>
    ''' The six text fields come in one set for the primary and one for the secondary coordinate; a
    ''' null column reads as an empty string.
    ''' </summary>
    Public _CoordinateMethod1 As String
    Public Property CoordinateMethod1 As String
        Get
            CoordinateMethod1 = _CoordinateMethod1
        End Get
        Set
            _CoordinateMethod1 = Value
        End Set
    End Property
    Public _CoordinateSource1 As String
    Public Property CoordinateSource1 As String
        Get
            CoordinateSource1 = _CoordinateSource1
        End Get
        Set
            _CoordinateSource1 = Value
        End Set
    End Property
    Public _CoordinateQuality1 As String
    Public Property CoordinateQuality1 As String
        Get
            CoordinateQuality1 = _CoordinateQuality1
        End Get
        Set
            _CoordinateQuality1 = Value
        End Set
    End Property
    Public _CoordinateMethod2 As String
    Public Property CoordinateMethod2 As String
        Get
            CoordinateMethod2 = _CoordinateMethod2
        End Get
        Set
            _CoordinateMethod2 = Value
        End Set
    End Property
    Public _CoordinateSource2 As String
    Public Property CoordinateSource2 As String
        Get
            CoordinateSource2 = _CoordinateSource2
        End Get
        Set
            _CoordinateSource2 = Value
        End Set
    End Property
    Public _CoordinateQuality2 As String
    Public Property CoordinateQuality2 As String
        Get
            CoordinateQuality2 = _CoordinateQuality2
        End Get
        Set
            _CoordinateQuality2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Keeps the row itself, so UpdateRow later writes into the same data-set row the point came
    ''' from.
    ''' </summary>
    Public Sub New(ByVal DataRow As DataRow)
        Try
            Me.DataRow = DataRow

            Load(Me.DataRow)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Null columns become -999 for projections and numbers, "" for text.
    ''' </summary>
    Public Sub Load(ByVal DataRow As DataRow)
        ' An exception stops the load at the failing column, for example a table without Z1: the
        ' properties after it keep their previous values and the error is shown in a message box.
        Try
            ' nz returns an Object that VB converts on assignment, so a null Projection1 becomes
            ' -999 and a null Z1 becomes -999.0.
            Projection1 = nz(DataRow.Item("Projection1"), -999)
            X1 = nz(DataRow.Item("X1"), -999)
            Y1 = nz(DataRow.Item("Y1"), -999)
            Z1 = nz(DataRow.Item("Z1"), -999)
            Projection2 = nz(DataRow.Item("Projection2"), -999)
            X2 = nz(DataRow.Item("X2"), -999)
            Y2 = nz(DataRow.Item("Y2"), -999)
            Z2 = nz(DataRow.Item("Z2"), -999)
            Longitude = nz(DataRow.Item("Longitude"), -999)
            Latitude = nz(DataRow.Item("Latitude"), -999)
            CoordinateMethod1 = nz(DataRow.Item("CoordinateMethod1"), "")
            CoordinateSource1 = nz(DataRow.Item("CoordinateSource1"), "")
            CoordinateQuality1 = nz(DataRow.Item("CoordinateQuality1"), "")
            CoordinateMethod2 = nz(DataRow.Item("CoordinateMethod2"), "")
            CoordinateSource2 = nz(DataRow.Item("CoordinateSource2"), "")
            CoordinateQuality2 = nz(DataRow.Item("CoordinateQuality2"), "")
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors Load column for column; the changes stay in the DataRow until PointDataSet.Save
    ''' writes its Points table.
    ''' </summary>
    Public Sub UpdateRow()
        Try
            ' nulv turns the markers back into DBNull, so a null Z1 that was read as -999 is
            ' stored as null again; a coordinate that truly equals -999 is stored as null too.
            DataRow("Projection1") = nulv(Projection1, -999)
            DataRow("X1") = nulv(X1, -999)
            DataRow("Y1") = nulv(Y1, -999)
            DataRow("Z1") = nulv(Z1, -999)
            DataRow("Projection2") = nulv(Projection2, -999)
            DataRow("X2") = nulv(X2, -999)
            DataRow("Y2") = nulv(Y2, -999)
            DataRow("Z2") = nulv(Z2, -999)
            DataRow("Longitude") = nulv(Longitude, -999)
            DataRow("Latitude") = nulv(Latitude, -999)
            ' An empty text field is likewise written as DBNull rather than an empty string.
            DataRow("CoordinateMethod1") = nulv(CoordinateMethod1, "")
            DataRow("CoordinateSource1") = nulv(CoordinateSource1, "")
            DataRow("CoordinateQuality1") = nulv(CoordinateQuality1, "")
            DataRow("CoordinateMethod2") = nulv(CoordinateMethod2, "")
            DataRow("CoordinateSource2") = nulv(CoordinateSource2, "")
            DataRow("CoordinateQuality2") = nulv(CoordinateQuality2, "")
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
End Class
