Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Data

Public Class TextToEnableConverter
    Implements IValueConverter
    ''' <summary>
    ''' "1.5,-2" matches; seven decimals, spaces or an empty string do not.
    ''' </summary>
    Private ReadOnly _pattern As String = "^-?\d+(\.\d{1,6})?,-?\d+(\.\d{1,6})?$"

    ''' <summary>
    ''' Returns a Boolean, True only when the whole text is two comma-separated numbers.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' テキストが「数値,数値」形式の座標（小数点以下6桁まで）かどうかを判定
        ' テキストが空欄の場合は False を返す
        If TypeOf value Is String Then
            ' The anchors force a whole-string match, so "1,2x" fails; "1.,2" fails because a
            ' decimal point needs a digit after it; .NET's \d accepts any Unicode digit, not only
            ' 0-9.
            Return Regex.IsMatch(CStr(value), _pattern)
        Else
            ' Nothing or non-string values such as a Double give False instead of throwing.
            Return False
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Suits one-way bindings only; writing back throws.
        Throw New NotImplementedException()
    End Function
End Class
