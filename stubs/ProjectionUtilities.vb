' Stand-in for the outside projection library (ProjectionUtilities): projections read from the
' database's Projections table, conversions handed on to ProjNET, polygon text read by
' NetTopologySuite.

Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations

Namespace ProjectionUtilities

    ''' <summary>
    ''' The OGC WKT of every projection code in the Projections table.
    ''' </summary>
    Public Class ProjectionList
        Inherits Dictionary(Of Integer, String)

        Public Sub New(ByVal ConnectData As String)
            Dim ErrMsg As String = ""
            Dim Table As New DBUtilities.dbTable(ConnectData, "SELECT Projection, Wkt FROM Projections", "Projections", True, False, ErrMsg)
            If ErrMsg <> "" Then Throw New Exception(ErrMsg)

            For Each Row As DataRow In Table.DataTable.Rows
                Add(Row("Projection"), Row("Wkt"))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Converts from any projection in the list into ToProjection. Path (where projection resources
    ''' lie) is taken; ProjNET needs none.
    ''' </summary>
    Public Class Transformation
        Dim List As ProjectionList
        Dim ToProjection As Integer

        Public Sub New(ByVal List As ProjectionList, ByVal ToProjection As Integer, ByVal Path As String)
            Me.List = List
            Me.ToProjection = ToProjection
        End Sub

        ''' <summary>
        ''' False, with ErrMsg, when a code is not in the list or the conversion fails.
        ''' </summary>
        Public Function Transform(ByVal FromProjection As Integer, ByVal X As Double, ByVal Y As Double, ByVal Z As Double, ByRef X2 As Double, ByRef Y2 As Double, ByRef Z2 As Double, ByRef ErrMsg As String) As Boolean
            Try
                Dim Factory As New CoordinateSystemFactory
                Dim Conversion = New CoordinateTransformationFactory().CreateFromCoordinateSystems(Factory.CreateFromWkt(List(FromProjection)), Factory.CreateFromWkt(List(ToProjection)))
                ' Both systems are two-dimensional: Z is passed through.
                Dim Result() As Double = Conversion.MathTransform.Transform(New Double() {X, Y})
                X2 = Result(0)
                Y2 = Result(1)
                Z2 = Z
                Return True
            Catch ex As Exception
                ErrMsg = ex.Message
                Return False
            End Try
        End Function
    End Class

End Namespace

Namespace ProjectionUtilities.Convert

    Public Class WKT
        ''' <summary>
        ''' Reads a POLYGON. Coord gets every ring's points one after another, the shell first;
        ''' InnerIndex(I) is the first index of ring I and InnerIndex(ring count) the total;
        ''' CoordIndex is the ring count; XMin to YMax are the envelope.
        ''' </summary>
        Public Shared Sub WKTParse(ByVal Wkt As String, ByVal Coord() As System.Windows.Point, ByVal InnerIndex() As Integer, ByRef CoordIndex As Integer, ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double)
            Dim Shape As Polygon = New WKTReader().Read(Wkt)
            Dim Rings As New List(Of LineString) From {Shape.ExteriorRing}
            Rings.AddRange(Shape.InteriorRings)

            Dim K As Integer = 0
            For I = 0 To Rings.Count - 1
                InnerIndex(I) = K
                For Each Point In Rings(I).Coordinates
                    Coord(K) = New System.Windows.Point(Point.X, Point.Y)
                    K += 1
                Next
            Next
            InnerIndex(Rings.Count) = K
            CoordIndex = Rings.Count

            XMin = Shape.EnvelopeInternal.MinX
            YMin = Shape.EnvelopeInternal.MinY
            XMax = Shape.EnvelopeInternal.MaxX
            YMax = Shape.EnvelopeInternal.MaxY
        End Sub
    End Class

End Namespace
