''' <summary>
''' Base of the classes that wrap one database row.
''' </summary>
Public Class PointObject
    Public DataRow As DataRow
End Class
