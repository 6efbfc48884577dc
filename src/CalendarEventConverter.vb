Imports System.Globalization

''' <summary>
''' Marks a calendar day cell (bound to its date) with the W1_KojiList.List3 entry of that day:
''' ConverterParameter "Icons" gives the value its icon name stands for in the target enum (the
''' PackIconKind of a PackIcon), any other parameter its tip. A day with no
''' entry gives Nothing.
''' </summary>
Public Class CalendarEventConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not TypeOf value Is Date Then Return Nothing
        Dim entry = W1_KojiList.List3.FirstOrDefault(Function(c) c.EventDay.Date = CDate(value).Date)
        If entry Is Nothing Then Return Nothing
        Return If(CStr(parameter) = "Icons", [Enum].Parse(targetType, entry.Icons), entry.Tips)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
