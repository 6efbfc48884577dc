' Binds JSON keys date and name to string properties.
Imports System.Text.Json.Serialization

Namespace Board
Public Class JSONRow

    ''' <summary>
    ''' Brackets escape the Date keyword.
    ''' </summary>
    <JsonPropertyName("date")>
    Public Property [Date] As String

    <JsonPropertyName("name")>
    Public Property Name As String

End Class
End Namespace
