' Hosts one Visual inside a WPF FrameworkElement, taking it out of any Panel that already holds it
' so it can be added as this element's visual child.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media


Public Class VisualHost
    Inherits FrameworkElement

    Private _visual As Visual

    ' 생성자
    Public Sub New(visual As Visual)
        Me._visual = visual

        If visual IsNot Nothing AndAlso VisualTreeHelper.GetParent(visual) IsNot Nothing Then

            Dim p As Panel = TryCast(VisualTreeHelper.GetParent(visual), Panel)
            If p IsNot Nothing Then
                ' A visual can have only one parent, so it leaves its old Panel before being
                ' attached below.
                p.Children.Remove(CType(visual, UIElement))
            End If
        End If

        AddVisualChild(Me._visual)
    End Sub

    ' VisualChildCollection을 위해 Visual을 반환
    Protected Overrides Function GetVisualChild(index As Integer) As Visual
        Return Me._visual
    End Function

    Protected Overrides ReadOnly Property VisualChildrenCount As Integer
        Get
            ' Visual은 1개
            Return 1
        End Get
    End Property

End Class
