' Shows one year's holiday list, split into lines, and colors red each line that contains the
' highlight date. The constructor stores the date before calling DisplayMessage because both the
' title and the matching read it.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

Public Class HolidayInfo
    Private ReadOnly _highlightDate As Date
    Sub New(message As String, highlightDate As Date)
        Me.InitializeComponent()
        _highlightDate = highlightDate
        DisplayMessage(message)
    End Sub

    Private Sub DisplayMessage(message As String)
        TitleTextBlock.Text = $"{_highlightDate:yyyy}年の祝祭日"
        MessageTextBlock.Inlines.Clear()

        Dim holidays As String() = message.Split({Environment.NewLine}, StringSplitOptions.None)
        For Each holiday As String In holidays
            ' A line matches only when it contains the date in exactly this form. The slash in a
            ' custom format is replaced by the current culture's date separator.
            If holiday.Contains(_highlightDate.ToString("yyyy/MM/dd")) Then
                MessageTextBlock.Inlines.Add(New Run(holiday) With {
                    .Foreground = Brushes.Red
                })
            Else
                MessageTextBlock.Inlines.Add(New Run(holiday))
            End If
            MessageTextBlock.Inlines.Add(New LineBreak())
        Next
    End Sub
End Class
