' Stand-in for AvalonDock written for TalvaVel: the small pieces the DockingManager view is made of.
Imports AvalonDock.Layout

Namespace AvalonDock.Controls

    ''' <summary>
    ''' Tab header of one content: its Title (kept up to date), its ToolTip, and the content as
    ''' DataContext. Anchorables get a context menu entry to auto-hide them.
    ''' </summary>
    Public Class LayoutTabHeader
        Inherits TextBlock

        Public Sub New(model As LayoutContent)
            DataContext = model
            SetBinding(TextProperty, New Binding(NameOf(LayoutContent.Title)) With {.Source = model})
            SetBinding(ToolTipProperty, New Binding(NameOf(LayoutContent.ToolTip)) With {.Source = model})
            Dim a = TryCast(model, LayoutAnchorable)
            If a IsNot Nothing AndAlso a.CanAutoHide Then
                Dim item As New MenuItem() With {.Header = "Auto Hide"}
                AddHandler item.Click, Sub() a.ToggleAutoHide()
                ContextMenu = New ContextMenu()
                ContextMenu.Items.Add(item)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Button on the manager's right strip for an auto-hidden anchorable. Pressing it docks the
    ''' anchorable again. Its DataContext is the anchorable.
    ''' </summary>
    Public Class AutoHideButton
        Inherits Border

        Public Sub New(model As LayoutAnchorable)
            Me.Model = model
            DataContext = model
            Padding = New Thickness(2, 6, 2, 6)
            Margin = New Thickness(1, 2, 1, 2)
            BorderThickness = New Thickness(1)
            BorderBrush = SystemColors.ActiveBorderBrush
            Background = SystemColors.ControlBrush
            Cursor = Cursors.Hand
            Dim text As New TextBlock() With {.LayoutTransform = New RotateTransform(90)}
            text.SetBinding(TextBlock.TextProperty, New Binding(NameOf(LayoutContent.Title)) With {.Source = model})
            Child = text
            SetBinding(ToolTipProperty, New Binding(NameOf(LayoutContent.ToolTip)) With {.Source = model})
        End Sub

        Private ReadOnly Property Model As LayoutAnchorable

        Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnPreviewMouseLeftButtonDown(e)
            If Model.IsAutoHidden Then Model.ToggleAutoHide()
        End Sub
    End Class

End Namespace
