' Stand-in for the outside Utilities library: only the members that PointUtilities calls.
' ChPolygon hands the point-in-polygon test on to NetTopologySuite.

Imports NetTopologySuite.Geometries

Namespace Utilities

    Public Module Strings
        ''' <summary>
        ''' Default for Nothing or DBNull, else Value.
        ''' </summary>
        Public Function nz(ByVal Value As Object, ByVal [Default] As Object) As Object
            If IsNothing(Value) OrElse IsDBNull(Value) Then Return [Default]
            Return Value
        End Function
        ''' <summary>
        ''' DBNull when Value equals NullValue (the marker of a missing value), else Value.
        ''' </summary>
        Public Function nulv(ByVal Value As Object, ByVal NullValue As Object) As Object
            If Value = NullValue Then Return DBNull.Value
            Return Value
        End Function
        Public Sub change(ByRef Text As String, ByVal Find As String, ByVal Replace As String)
            Text = Text.Replace(Find, Replace)
        End Sub
    End Module

    Public Module Arrays
        ''' <summary>
        ''' True when (PX, PY) lies within Tolerance of the polygon made of the first N vertices
        ''' (inside or on its edge for 0). An open ring is closed.
        ''' </summary>
        Public Function ChPolygon(ByVal X() As Double, ByVal Y() As Double, ByVal N As Integer, ByVal PX As Double, ByVal PY As Double, ByVal Tolerance As Double) As Boolean
            Dim Ring As New List(Of Coordinate)
            For I = 0 To N - 1
                Ring.Add(New Coordinate(X(I), Y(I)))
            Next
            If Not Ring(0).Equals2D(Ring(N - 1)) Then Ring.Add(Ring(0))

            Dim Factory As New GeometryFactory
            Return Factory.CreatePolygon(Ring.ToArray).IsWithinDistance(Factory.CreatePoint(New Coordinate(PX, PY)), Tolerance)
        End Function
    End Module

End Namespace
