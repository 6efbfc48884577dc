' Formats a date for one-way display, giving an empty string for the default date and only the
' bracketed day for midnight-hour times.
Imports System.Globalization
Imports System.Windows.Data

Public Class NullableDateConverterK
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' DateTime型の値を "MM/dd　HH:mm" または "(MM/dd)" 形式に変換
        If value = New DateTime(1, 1, 1, 0, 0, 0) Then
            Return ""
        Else
            Dim TempDate As Date = value
            ' Any time in hour 0 counts, so 05/03 00:30 shows as (05/03) with its minutes dropped.
            If TempDate.Hour = 0 Then
                Return "(" & TempDate.ToString("MM/dd") & ")"
            Else
                Return TempDate.ToString("MM/dd　HH:mm")
            End If
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
