' Shifts a bound DateTime one month forward on the way to the view and one month back on the way
' to the source. If the cast fails, the catch leaves dt at DateTime.Now, so the current time comes
' back unshifted.
Imports System.Globalization
Imports System.Windows.Data

Public Class CalendarMonthSyncConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim dt As DateTime = DateTime.Now
        Try
            ' A Nothing value casts to DateTime.MinValue, which the next check passes through
            ' unchanged.
            dt = CType(value, DateTime)
            ' AddMonths clamps to the end of the month, so Jan 31 becomes Feb 28 or 29, and
            ' converting that back gives Jan 28 or 29 rather than Jan 31.
            If dt <> DateTime.MinValue Then
                '1ヶ月分プラス
                dt = dt.AddMonths(1)
            End If
        Catch ex As Exception

        End Try
        Return dt
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim dt As DateTime = DateTime.Now

        Try
            dt = CType(value, DateTime)
            ' Skipping MinValue here matters, because AddMonths(-1) on it would go below the
            ' earliest DateTime and throw.
            If dt <> DateTime.MinValue Then
                '1ヶ月分マイナス
                dt = dt.AddMonths(-1)
            End If
        Catch ex As Exception

        End Try
        Return dt
    End Function
End Class
