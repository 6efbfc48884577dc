' Converts a checkbox's Boolean value into the number 3 when checked and 0 otherwise, for use in
' one-way bindings.
Imports System.Globalization
Imports System.Windows.Data

Public Class CheckToFrozenConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' CheckBoxの値（TrueかFalse）をFrozenの数値（3か0）に変換
        ' valueがBoolean型であり、かつTrueの場合に3を返す
        If TypeOf value Is Boolean AndAlso CBool(value) Then
            Return 3
        Else
            ' Unchecked, Nothing or any non-Boolean value all give 0.
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Throws, so a two-way binding would fail on write-back.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' このコンバータではConvertBackは実装する必要なし
        Throw New NotImplementedException()
    End Function
End Class
