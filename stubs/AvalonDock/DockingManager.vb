' Stand-in for AvalonDock written for TalvaVel: DockingManager shows its Layout plainly.
' Panels become Grids (with splitters) along their Orientation, panes become TabControls,
' auto-hidden anchorables become buttons on a strip at the right edge. No floating, no drag docking.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports AvalonDock.Controls
Imports AvalonDock.Layout
Imports AvalonDock.Themes

Namespace AvalonDock

    <ContentProperty("Layout")>
    Public Class DockingManager
        Inherits Control

        Public Shared ReadOnly LayoutProperty As DependencyProperty = DependencyProperty.Register(
            NameOf(Layout), GetType(LayoutRoot), GetType(DockingManager),
            New FrameworkPropertyMetadata(Nothing, AddressOf OnLayoutChanged))

        Public Shared ReadOnly ThemeProperty As DependencyProperty = DependencyProperty.Register(
            NameOf(Theme), GetType(Theme), GetType(DockingManager), New FrameworkPropertyMetadata(Nothing))

        Public Shared ReadOnly ActiveContentProperty As DependencyProperty = DependencyProperty.Register(
            NameOf(ActiveContent), GetType(Object), GetType(DockingManager),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnActiveContentChanged))

        Private ReadOnly _host As New Border()
        Private ReadOnly _contentHosts As New List(Of Border)
        Private ReadOnly _tabs As New Dictionary(Of LayoutContent, TabItem)
        Private _rebuildPending As Boolean
        Private _building As Boolean

        Public Sub New()
            AddVisualChild(_host)
            AddLogicalChild(_host)
            _host.SetBinding(Border.BackgroundProperty, New Binding(NameOf(Background)) With {.Source = Me})
            Layout = New LayoutRoot(New LayoutPanel(New LayoutDocumentPane()))
        End Sub

        ''' <summary>The layout shown. Replacing it rebuilds the view.</summary>
        Public Property Layout As LayoutRoot
            Get
                Return DirectCast(GetValue(LayoutProperty), LayoutRoot)
            End Get
            Set(value As LayoutRoot)
                SetValue(LayoutProperty, value)
            End Set
        End Property

        ''' <summary>Kept for the program; the stand-in draws the same whatever the theme.</summary>
        Public Property Theme As Theme
            Get
                Return DirectCast(GetValue(ThemeProperty), Theme)
            End Get
            Set(value As Theme)
                SetValue(ThemeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The LayoutContent whose tab was last selected. Setting it to a content of the layout
        ''' selects that tab (an auto-hidden anchorable is docked again first).
        ''' </summary>
        Public Property ActiveContent As Object
            Get
                Return GetValue(ActiveContentProperty)
            End Get
            Set(value As Object)
                SetValue(ActiveContentProperty, value)
            End Set
        End Property

        Private Shared Sub OnLayoutChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim m = DirectCast(d, DockingManager)
            Dim oldRoot = TryCast(e.OldValue, LayoutRoot)
            If oldRoot IsNot Nothing Then
                RemoveHandler oldRoot.Updated, AddressOf m.OnLayoutUpdated
            End If
            Dim newRoot = TryCast(e.NewValue, LayoutRoot)
            If newRoot IsNot Nothing Then
                AddHandler newRoot.Updated, AddressOf m.OnLayoutUpdated
            End If
            m.Rebuild()
        End Sub

        Private Shared Sub OnActiveContentChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim m = DirectCast(d, DockingManager)
            If Not m._building Then
                Dim a = TryCast(e.NewValue, LayoutAnchorable)
                If a IsNot Nothing AndAlso a.IsAutoHidden AndAlso a.Root Is m.Layout Then
                    ' Activating an auto-hidden anchorable here docks it back into its pane;
                    ' AvalonDock instead shows it from its side strip and leaves it auto-hidden.
                    a.ToggleAutoHide()
                    m.Rebuild()
                End If
                m.SelectTab(TryCast(e.NewValue, LayoutContent))
            End If
        End Sub

        ''' <summary>Changes inside the layout are gathered and shown in one rebuild.</summary>
        Private Sub OnLayoutUpdated(sender As Object, e As EventArgs)
            If _rebuildPending OrElse _building Then Return
            _rebuildPending = True
            Dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(Sub()
                                                                             If _rebuildPending Then Rebuild()
                                                                         End Sub))
        End Sub

        ''' <summary>Builds the view of Layout again from scratch.</summary>
        Private Sub Rebuild()
            _rebuildPending = False
            _building = True
            Try
                ' Free every shown content first so it can be given to its new tab.
                For Each b In _contentHosts
                    b.Child = Nothing
                Next
                _contentHosts.Clear()
                _tabs.Clear()
                _host.Child = Nothing

                Dim root = Layout
                If root Is Nothing Then Return
                Dim outer As New DockPanel()
                Dim hiddenOnes = root.Descendents().OfType(Of LayoutAnchorable)().Where(Function(a) a.IsAutoHidden AndAlso Not a.IsHidden).ToList()
                If hiddenOnes.Count > 0 Then
                    Dim strip As New StackPanel() With {.Orientation = Orientation.Vertical}
                    For Each a In hiddenOnes
                        strip.Children.Add(New AutoHideButton(a))
                    Next
                    DockPanel.SetDock(strip, Dock.Right)
                    outer.Children.Add(strip)
                End If
                Dim center = BuildElement(root.RootPanel)
                If center IsNot Nothing Then outer.Children.Add(center)
                _host.Child = outer
            Finally
                _building = False
            End Try
            SelectTab(TryCast(ActiveContent, LayoutContent))
        End Sub

        Private Function BuildElement(e As LayoutElement) As UIElement
            Dim panel = TryCast(e, LayoutPanel)
            If panel IsNot Nothing Then Return BuildPanel(panel)
            Dim pane = TryCast(e, LayoutPane)
            If pane IsNot Nothing Then Return BuildPane(pane)
            Return Nothing
        End Function

        Private Function BuildPanel(panel As LayoutPanel) As UIElement
            Dim parts As New List(Of KeyValuePair(Of LayoutPositionableElement, UIElement))
            For Each c In panel.Children.Cast(Of LayoutPositionableElement)()
                Dim ui = BuildElement(c)
                If ui IsNot Nothing Then parts.Add(New KeyValuePair(Of LayoutPositionableElement, UIElement)(c, ui))
            Next
            If parts.Count = 0 Then Return Nothing
            Dim horizontal = panel.Orientation = Orientation.Horizontal
            Dim grid As New Grid()
            For i = 0 To parts.Count - 1
                If i > 0 Then
                    Dim splitter As New GridSplitter() With {
                        .ResizeBehavior = GridResizeBehavior.PreviousAndNext,
                        .HorizontalAlignment = HorizontalAlignment.Stretch,
                        .VerticalAlignment = VerticalAlignment.Stretch,
                        .Background = Brushes.Transparent}
                    AddCell(grid, splitter, horizontal, New GridLength(5))
                End If
                Dim el = parts(i).Key
                Dim size = If(horizontal, el.DockWidth, el.DockHeight)
                Dim cell = AddCell(grid, parts(i).Value, horizontal, size)
                ' Every cell gets the same fixed minimum, whereas AvalonDock takes each element's
                ' own DockMinWidth or DockMinHeight.
                If horizontal Then DirectCast(cell, ColumnDefinition).MinWidth = MinCellSize Else DirectCast(cell, RowDefinition).MinHeight = MinCellSize
            Next
            Return grid
        End Function

        ''' <summary>Smallest width (or height) of a panel's column (or row).</summary>
        Private Const MinCellSize As Double = 25

        ''' <summary>Adds ui as the next column (or row) of grid; returns the column/row definition.</summary>
        Private Shared Function AddCell(grid As Grid, ui As UIElement, horizontal As Boolean, size As GridLength) As DefinitionBase
            If horizontal Then
                Dim cd As New ColumnDefinition() With {.Width = size}
                grid.ColumnDefinitions.Add(cd)
                Grid.SetColumn(ui, grid.ColumnDefinitions.Count - 1)
                grid.Children.Add(ui)
                Return cd
            End If
            Dim rd As New RowDefinition() With {.Height = size}
            grid.RowDefinitions.Add(rd)
            Grid.SetRow(ui, grid.RowDefinitions.Count - 1)
            grid.Children.Add(ui)
            Return rd
        End Function

        Private Function BuildPane(pane As LayoutPane) As UIElement
            Dim all = pane.Contents
            Dim shown = all.Where(Function(c) Not IsLeftOut(c)).ToList()
            If shown.Count = 0 Then Return Nothing
            Dim tc As New TabControl()
            If TypeOf pane Is LayoutAnchorablePane Then tc.TabStripPlacement = Dock.Bottom
            For Each c In shown
                Dim item As New TabItem() With {.Header = New LayoutTabHeader(c), .Tag = c}
                Dim ui = TryCast(c.Content, UIElement)
                If ui IsNot Nothing Then
                    Detach(ui)
                    Dim b As New Border()
                    If ui.Dispatcher Is Dispatcher AndAlso VisualTreeHelper.GetParent(ui) Is Nothing AndAlso LogicalTreeHelper.GetParent(ui) Is Nothing Then b.Child = ui
                    _contentHosts.Add(b)
                    item.Content = b
                Else
                    item.Content = c.Content
                End If
                tc.Items.Add(item)
                _tabs(c) = item
            Next
            Dim sel = pane.SelectedContent
            tc.SelectedIndex = If(sel IsNot Nothing AndAlso shown.Contains(sel), shown.IndexOf(sel), 0)
            AddHandler tc.SelectionChanged, Sub(s, ev) OnTabSelectionChanged(tc, pane, ev)
            Return tc
        End Function

        Private Shared Function IsLeftOut(c As LayoutContent) As Boolean
            Dim a = TryCast(c, LayoutAnchorable)
            Return a IsNot Nothing AndAlso (a.IsHidden OrElse a.IsAutoHidden)
        End Function

        ''' <summary>Takes a UIElement from whatever parent it still has, so it can be re-parented.</summary>
        Private Shared Sub Detach(ui As UIElement)
            Dim p = If(LogicalTreeHelper.GetParent(ui), VisualTreeHelper.GetParent(ui))
            If TypeOf p Is Decorator Then
                DirectCast(p, Decorator).Child = Nothing
            ElseIf TypeOf p Is ContentControl Then
                DirectCast(p, ContentControl).Content = Nothing
            ElseIf TypeOf p Is Panel Then
                DirectCast(p, Panel).Children.Remove(ui)
            ElseIf TypeOf p Is ContentPresenter Then
                DirectCast(p, ContentPresenter).Content = Nothing
            End If
        End Sub

        Private Sub OnTabSelectionChanged(tc As TabControl, pane As LayoutPane, e As SelectionChangedEventArgs)
            ' SelectionChanged also bubbles up from lists and grids inside the contents.
            If e.OriginalSource IsNot tc OrElse _building Then Return
            Dim item = TryCast(tc.SelectedItem, TabItem)
            Dim c = TryCast(item?.Tag, LayoutContent)
            If c Is Nothing Then Return
            pane.SelectedContentIndex = pane.Contents.IndexOf(c)
            ActiveContent = c
        End Sub

        Private Sub SelectTab(c As LayoutContent)
            If c Is Nothing Then Return
            Dim item As TabItem = Nothing
            If _tabs.TryGetValue(c, item) Then
                item.IsSelected = True
                Dim pane = TryCast(c.Parent, LayoutPane)
                If pane IsNot Nothing Then pane.SelectedContentIndex = pane.Contents.IndexOf(c)
            End If
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            If index <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(index))
            Return _host
        End Function

        Protected Overrides ReadOnly Property LogicalChildren As IEnumerator
            Get
                Return New Object() {_host}.GetEnumerator()
            End Get
        End Property

        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            _host.Measure(constraint)
            Return _host.DesiredSize
        End Function

        Protected Overrides Function ArrangeOverride(arrangeBounds As Size) As Size
            _host.Arrange(New Rect(arrangeBounds))
            Return arrangeBounds
        End Function
    End Class

End Namespace
