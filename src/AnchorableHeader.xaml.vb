''' <summary>
''' Holds only IconKind and Title. The empty Grid does not display either.
''' </summary>
Public Class AnchorableHeader
    Public Property IconKind As String
    Public Property Title As String

End Class
