Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports AvalonDock
Imports AvalonDock.Layout
Imports LiveCharts.Wpf
Imports MaterialDesignThemes.Wpf
Imports Microsoft.Web.WebView2.Wpf

Partial Public Class W1_KojiList
    Inherits System.Windows.Controls.UserControl

End Class
