Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports AvalonDock
Imports AvalonDock.Layout
Imports LiveCharts.Wpf
Imports MaterialDesignThemes.Wpf
Imports Microsoft.Web.WebView2.Wpf

Partial Public Class W1_KojiList
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Opens the print preview with the listed rows and one ColumnInfo per grid column, in
    ''' display order.
    ''' </summary>
    Private Sub PrintList()
        Dim columns As New List(Of ColumnInfo)
        For Each column In Dg_Koji.Columns.OrderBy(Function(c) c.DisplayIndex)
            columns.Add(New ColumnInfo With {
                .Header = CStr(column.Header),
                .PropertyName = column.SortMemberPath,
                .IsVisible = column.Visibility = Visibility.Visible,
                .Width = column.ActualWidth})
        Next
        Dim printWindow As New PrintDialogWindow(List1, columns) With {.Owner = Window.GetWindow(Me)}
        printWindow.ShowDialog()
    End Sub

End Class
