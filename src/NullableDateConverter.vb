Imports System.Globalization
Imports System.Windows.Data

Public Class NullableDateConverter
    Implements IValueConverter

    ''' <summary>
    ''' Shows a bound value as month/day text, ignoring the culture argument, so the separator and
    ''' digits follow the current thread culture.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' DateTime型の値を "MM/dd" 形式に変換
        If value Is Nothing OrElse (TypeOf value Is DateTime AndAlso CDate(value) < New DateTime(2, 1, 1)) Then
            ' Nothing, or any DateTime before year 2 (such as DateTime.MinValue), shows "-" in
            ' place of a date.
            Return "-"
        Else
            ' A non-DateTime value is converted here by late binding and throws if it cannot
            ' become a Date.
            Dim TempDate As Date = value
            ' March 5 gives "03/05"; "/" becomes the culture's date separator.
            Return TempDate.ToString("MM/dd")
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
