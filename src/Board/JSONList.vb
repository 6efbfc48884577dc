' Holds a list of date-and-name rows.
Namespace Board
Public Class JSONList

    ''' <summary>
    ''' Nothing until assigned.
    ''' </summary>
    Public Property Rows As List(Of JSONRow)

End Class
End Namespace
