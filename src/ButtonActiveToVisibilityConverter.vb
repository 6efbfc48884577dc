' Combines several bound values into one Visibility: Visible when any value converts to True,
' Collapsed otherwise. The conversion runs in one direction only.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class ButtonActiveToVisibilityConverter
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' The loop stops at the first True value, so values after it are never converted.
        For Each value In values
            If CBool(value) Then
                Return Visibility.Visible
            End If
        Next
        ' Reached when no value is True, and also when the values array is empty.
        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
