''' <summary>
''' Describes one grid column by its header text, source property name, visibility and width.
''' </summary>
Public Class ColumnInfo
    Public Property Header As String
    Public Property PropertyName As String
    Public Property IsVisible As Boolean
    Public Property Width As Double
End Class
