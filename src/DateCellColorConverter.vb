Imports System.Globalization

''' <summary>
''' Colours a grid cell whose column shows a date: values are the row, the cell's column, the
''' brushes of Cp_Today, Cp_Yesterday and Cp_Soon and the Txt_Soondays text. Today takes the first
''' brush, a past date the second and a date within the "soon" days the third; other cells keep
''' their style's background.
''' </summary>
Public Class DateCellColorConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim column = TryCast(values(1), DataGridColumn)
        If values(0) Is Nothing OrElse column Is Nothing OrElse String.IsNullOrEmpty(column.SortMemberPath) Then Return DependencyProperty.UnsetValue
        Dim cellValue = values(0).GetType().GetProperty(column.SortMemberPath)?.GetValue(values(0))
        If Not TypeOf cellValue Is Date Then Return DependencyProperty.UnsetValue
        Dim day As Date = CDate(cellValue).Date
        Dim soonDays As Integer
        If day = Today Then
            Return values(2)
        ElseIf day < Today Then
            Return values(3)
        ElseIf Integer.TryParse(CStr(values(5)), soonDays) AndAlso day <= Today.AddDays(soonDays) Then
            Return values(4)
        End If
        Return DependencyProperty.UnsetValue
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
