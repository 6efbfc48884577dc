' Maps an expander's Boolean expanded state to a button's Visibility, showing the button only
' while expanded, for one-way bindings.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class ExpanderToButtonVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Expanderの値（TrueかFalse）をボタンの可視性（Visible or Collapsed）に変換
        If TypeOf value Is Boolean Then
            ' Collapsed also frees the button's layout space, unlike Hidden.
            Return If(CBool(value), Visibility.Visible, Visibility.Collapsed)
        Else
            ' Nothing or any non-Boolean value hides the button instead of throwing.
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' このコンバータではConvertBackは実装する必要なし
        Throw New NotImplementedException()
    End Function
End Class
