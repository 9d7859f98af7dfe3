' Stand-in for the outside MetaDataUtilities2 library: plain holders for another database's
' connection and format, as Area.DB1 and Area.DB2 use them.

Namespace MetaDataUtilities2

    Public Class DB
        Public DBConnect As String
        Public DBFormat As DBFormat
    End Class

    Public Class DBFormat
        Public DBFormat As String
    End Class

End Namespace
