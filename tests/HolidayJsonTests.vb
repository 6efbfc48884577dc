Imports System.Text.Json
Imports Xunit

Public Class HolidayJsonTests
    <Fact>
    Public Sub RowsReadFromTheHolidayListShape()
        Dim json = "[{""date"":""2024-01-01"",""name"":""元日"",""week"":""月""},{""date"":""2024-02-11"",""name"":""建国記念の日""}]"
        ' Case-insensitive matching binds the lowercase keys to Date and Name; the second row
        ' omits "week" and still deserializes.
        Dim rows = JsonSerializer.Deserialize(Of List(Of Board.JSONRow))(json, New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
        Assert.Equal(2, rows.Count)
        Assert.Equal("2024-01-01", rows(0).Date)
        Assert.Equal("元日", rows(0).Name)
        ' Date stays a string, so "2024-02-11" becomes "2024/02/11" before parsing.
        Assert.Equal(#2/11/2024#, Date.Parse(rows(1).Date.Replace("-", "/")))
    End Sub
End Class
