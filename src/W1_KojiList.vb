Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class W1_KojiList
    Inherits UserControl


End Class
