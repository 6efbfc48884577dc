' Stand-in for MaterialDesignThemes.Wpf (the MaterialDesignInXaml library), written for TalvaVel.
' Small controls and attached properties. Templates for the templated ones are in Themes/Generic.xaml.

Namespace MaterialDesignThemes.Wpf

    ''' <summary>
    ''' Draws one Unicode glyph for its Kind, in its Foreground, sized to fit. Kinds missing from the
    ''' table draw the first letter of their name.
    ''' </summary>
    Public Class PackIcon
        Inherits Control

        Private Shared ReadOnly Glyphs As New Dictionary(Of PackIconKind, String) From {
            {PackIconKind.AlphaACircle, "Ⓐ"}, {PackIconKind.AlphaACircleOutline, "Ⓐ"},
            {PackIconKind.ArrowCollapseAll, "⊟"}, {PackIconKind.ArrowExpandAll, "⊞"},
            {PackIconKind.ArrowLeft, "←"}, {PackIconKind.ArrowRight, "→"}, {PackIconKind.ArrowRightBoldBox, "▶"},
            {PackIconKind.Calendar, "▦"}, {PackIconKind.CalendarMonth, "▦"}, {PackIconKind.Check, "✓"},
            {PackIconKind.ChevronLeft, "〈"}, {PackIconKind.ChevronRight, "〉"},
            {PackIconKind.CircleBoxOutline, "□"}, {PackIconKind.CircleOutline, "○"}, {PackIconKind.CityVariantOutline, "▥"},
            {PackIconKind.Close, "✕"}, {PackIconKind.CloseCircle, "●"}, {PackIconKind.EmailLockOutline, "✉"},
            {PackIconKind.Excavator, "⚒"}, {PackIconKind.FileClockOutline, "◷"}, {PackIconKind.FilePdfBox, "▤"},
            {PackIconKind.FolderOpen, "▭"}, {PackIconKind.FolderOutline, "▭"}, {PackIconKind.Gavel, "⚖"},
            {PackIconKind.HelpCircle, "?"}, {PackIconKind.HelpCircleOutline, "?"}, {PackIconKind.Home, "⌂"},
            {PackIconKind.Magnify, "⌕"}, {PackIconKind.MagnifyMinusOutline, "－"}, {PackIconKind.MagnifyPlusOutline, "＋"},
            {PackIconKind.MedalOutline, "◎"}, {PackIconKind.MinusCircle, "−"}, {PackIconKind.Printer, "⎙"},
            {PackIconKind.Refresh, "↻"}, {PackIconKind.Soccer, "⚽"}, {PackIconKind.TableEdit, "✎"},
            {PackIconKind.ViewDashboardOutline, "▦"}, {PackIconKind.ViewSplitHorizontal, "⬒"}, {PackIconKind.ViewSplitVertical, "◧"}}

        Private Shared ReadOnly GlyphFace As New Typeface("Segoe UI Symbol, Yu Gothic UI, Meiryo")

        Shared Sub New()
            ForegroundProperty.OverrideMetadata(GetType(PackIcon), New FrameworkPropertyMetadata(
                SystemColors.ControlTextBrush, FrameworkPropertyMetadataOptions.Inherits Or FrameworkPropertyMetadataOptions.AffectsRender))
        End Sub

        Public Shared ReadOnly KindProperty As DependencyProperty = DependencyProperty.Register(
            "Kind", GetType(PackIconKind), GetType(PackIcon), New FrameworkPropertyMetadata(PackIconKind.None, FrameworkPropertyMetadataOptions.AffectsRender))

        Public Property Kind As PackIconKind
            Get
                Return CType(GetValue(KindProperty), PackIconKind)
            End Get
            Set(value As PackIconKind)
                SetValue(KindProperty, value)
            End Set
        End Property

        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            Return New Size(Math.Min(16.0, constraint.Width), Math.Min(16.0, constraint.Height))
        End Function

        ''' <summary>
        ''' Draws a font glyph scaled to 85% of the smaller side, whereas the library's PackIcon
        ''' draws the vector path data kept for each Kind, so shapes and sizes here only approximate
        ''' it.
        ''' </summary>
        Protected Overrides Sub OnRender(dc As DrawingContext)
            Dim size = Math.Min(ActualWidth, ActualHeight)
            If Kind = PackIconKind.None OrElse size <= 0 Then Return
            Dim glyph As String = Nothing
            If Not Glyphs.TryGetValue(Kind, glyph) Then glyph = Kind.ToString().Substring(0, 1)
            Dim text As New FormattedText(glyph, Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight,
                                          GlyphFace, size * 0.85, Foreground, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
            dc.DrawText(text, New Point((ActualWidth - text.Width) / 2, (ActualHeight - text.Height) / 2))
        End Sub
    End Class

    ''' <summary>A content area painted with the palette brushes its Mode names.</summary>
    Public Class ColorZone
        Inherits ContentControl

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(ColorZone), New FrameworkPropertyMetadata(GetType(ColorZone)))
        End Sub

        Public Shared ReadOnly ModeProperty As DependencyProperty = DependencyProperty.Register(
            "Mode", GetType(ColorZoneMode), GetType(ColorZone), New FrameworkPropertyMetadata(ColorZoneMode.Standard))

        Public Property Mode As ColorZoneMode
            Get
                Return CType(GetValue(ModeProperty), ColorZoneMode)
            End Get
            Set(value As ColorZoneMode)
                SetValue(ModeProperty, value)
            End Set
        End Property
    End Class

    ''' <summary>Shows LeftDrawerContent over the content while IsLeftDrawerOpen; a click beside it closes it.</summary>
    <TemplatePart(Name:="PART_Overlay", Type:=GetType(UIElement))>
    Public Class DrawerHost
        Inherits ContentControl

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(DrawerHost), New FrameworkPropertyMetadata(GetType(DrawerHost)))
        End Sub

        Public Shared ReadOnly LeftDrawerContentProperty As DependencyProperty = DependencyProperty.Register(
            "LeftDrawerContent", GetType(Object), GetType(DrawerHost), New FrameworkPropertyMetadata(Nothing))

        Public Shared ReadOnly IsLeftDrawerOpenProperty As DependencyProperty = DependencyProperty.Register(
            "IsLeftDrawerOpen", GetType(Boolean), GetType(DrawerHost),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

        Public Property LeftDrawerContent As Object
            Get
                Return GetValue(LeftDrawerContentProperty)
            End Get
            Set(value As Object)
                SetValue(LeftDrawerContentProperty, value)
            End Set
        End Property

        Public Property IsLeftDrawerOpen As Boolean
            Get
                Return CBool(GetValue(IsLeftDrawerOpenProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsLeftDrawerOpenProperty, value)
            End Set
        End Property

        Private _overlay As UIElement

        Public Overrides Sub OnApplyTemplate()
            If _overlay IsNot Nothing Then RemoveHandler _overlay.MouseLeftButtonDown, AddressOf Overlay_Click
            MyBase.OnApplyTemplate()
            _overlay = TryCast(GetTemplateChild("PART_Overlay"), UIElement)
            If _overlay IsNot Nothing Then AddHandler _overlay.MouseLeftButtonDown, AddressOf Overlay_Click
        End Sub

        Private Sub Overlay_Click(sender As Object, e As MouseButtonEventArgs)
            SetCurrentValue(IsLeftDrawerOpenProperty, False)
            e.Handled = True
        End Sub
    End Class

    ''' <summary>An integer box with up and down buttons, kept between Minimum and Maximum.</summary>
    <TemplatePart(Name:="PART_Text", Type:=GetType(TextBox))>
    <TemplatePart(Name:="PART_Up", Type:=GetType(ButtonBase))>
    <TemplatePart(Name:="PART_Down", Type:=GetType(ButtonBase))>
    Public Class NumericUpDown
        Inherits Control

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(NumericUpDown), New FrameworkPropertyMetadata(GetType(NumericUpDown)))
        End Sub

        Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register(
            "Minimum", GetType(Integer), GetType(NumericUpDown), New FrameworkPropertyMetadata(0, AddressOf OnRangeChanged))

        Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register(
            "Maximum", GetType(Integer), GetType(NumericUpDown), New FrameworkPropertyMetadata(Integer.MaxValue, AddressOf OnRangeChanged))

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register(
            "Value", GetType(Integer), GetType(NumericUpDown),
            New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValueChanged, AddressOf CoerceValueToRange))

        Public Shared ReadOnly ValueChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent(
            "ValueChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Integer)), GetType(NumericUpDown))

        Public Property Minimum As Integer
            Get
                Return CInt(GetValue(MinimumProperty))
            End Get
            Set(value As Integer)
                SetValue(MinimumProperty, value)
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return CInt(GetValue(MaximumProperty))
            End Get
            Set(value As Integer)
                SetValue(MaximumProperty, value)
            End Set
        End Property

        Public Property Value As Integer
            Get
                Return CInt(GetValue(ValueProperty))
            End Get
            Set(value As Integer)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Integer)
            AddHandler(value As RoutedPropertyChangedEventHandler(Of Integer))
                [AddHandler](ValueChangedEvent, value)
            End AddHandler
            RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Integer))
                [RemoveHandler](ValueChangedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Integer))
                DirectCast(sender, UIElement).RaiseEvent(e)
            End RaiseEvent
        End Event

        Private Shared Sub OnRangeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            d.CoerceValue(ValueProperty)
        End Sub

        Private Shared Function CoerceValueToRange(d As DependencyObject, baseValue As Object) As Object
            Dim n = DirectCast(d, NumericUpDown)
            Dim v = CInt(baseValue)
            If v > n.Maximum Then v = n.Maximum
            If v < n.Minimum Then v = n.Minimum
            Return v
        End Function

        Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim n = DirectCast(d, NumericUpDown)
            n.ShowValue()
            n.RaiseEvent(New RoutedPropertyChangedEventArgs(Of Integer)(CInt(e.OldValue), CInt(e.NewValue), ValueChangedEvent))
        End Sub

        Private _text As TextBox

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            _text = TryCast(GetTemplateChild("PART_Text"), TextBox)
            If _text IsNot Nothing Then
                AddHandler _text.LostKeyboardFocus, Sub(s, e) ReadText()
                AddHandler _text.KeyDown, Sub(s, e) If e.Key = Key.Enter Then ReadText()
            End If
            Dim up = TryCast(GetTemplateChild("PART_Up"), ButtonBase)
            If up IsNot Nothing Then AddHandler up.Click, Sub(s, e) If Value < Maximum Then Value += 1
            Dim down = TryCast(GetTemplateChild("PART_Down"), ButtonBase)
            If down IsNot Nothing Then AddHandler down.Click, Sub(s, e) If Value > Minimum Then Value -= 1
            ShowValue()
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
            MyBase.OnMouseWheel(e)
            If Not IsKeyboardFocusWithin Then Return
            If e.Delta > 0 AndAlso Value < Maximum Then Value += 1
            If e.Delta < 0 AndAlso Value > Minimum Then Value -= 1
            e.Handled = True
        End Sub

        Private Sub ShowValue()
            If _text IsNot Nothing Then _text.Text = Value.ToString()
        End Sub

        Private Sub ReadText()
            Dim v As Integer
            If _text IsNot Nothing AndAlso Integer.TryParse(_text.Text, v) Then Value = v
            ShowValue()
        End Sub
    End Class

    ''' <summary>A text box for a time of day (H:mm); SelectedTime holds the parsed value.</summary>
    <TemplatePart(Name:="PART_Text", Type:=GetType(TextBox))>
    Public Class TimePicker
        Inherits Control

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(TimePicker), New FrameworkPropertyMetadata(GetType(TimePicker)))
        End Sub

        Public Shared ReadOnly SelectedTimeProperty As DependencyProperty = DependencyProperty.Register(
            "SelectedTime", GetType(Date?), GetType(TimePicker),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                          Sub(d, e) DirectCast(d, TimePicker).ShowTime()))

        Public Property SelectedTime As Date?
            Get
                Return CType(GetValue(SelectedTimeProperty), Date?)
            End Get
            Set(value As Date?)
                SetValue(SelectedTimeProperty, value)
            End Set
        End Property

        Private _text As TextBox

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            _text = TryCast(GetTemplateChild("PART_Text"), TextBox)
            If _text IsNot Nothing Then
                AddHandler _text.LostKeyboardFocus, Sub(s, e) ReadText()
                AddHandler _text.KeyDown, Sub(s, e) If e.Key = Key.Enter Then ReadText()
            End If
            ShowTime()
        End Sub

        Private Sub ShowTime()
            If _text Is Nothing Then Return
            ' Always uses the 24-hour H:mm pattern, whereas the library's TimePicker formats by
            ' culture and its Is24Hours setting and also offers a clock popup.
            _text.Text = If(SelectedTime.HasValue, SelectedTime.Value.ToString("H:mm"), "")
        End Sub

        Private Sub ReadText()
            If _text Is Nothing Then Return
            Dim t As Date
            If String.IsNullOrWhiteSpace(_text.Text) Then
                SelectedTime = Nothing
            ElseIf Date.TryParse(_text.Text, t) Then
                Dim baseDay = If(SelectedTime.HasValue, SelectedTime.Value.Date, Date.Today)
                SelectedTime = baseDay.Add(t.TimeOfDay)
            End If
            ShowTime()
        End Sub
    End Class

    ''' <summary>Picks a colour with red, green and blue sliders.</summary>
    <TemplatePart(Name:="PART_R", Type:=GetType(RangeBase))>
    <TemplatePart(Name:="PART_G", Type:=GetType(RangeBase))>
    <TemplatePart(Name:="PART_B", Type:=GetType(RangeBase))>
    Public Class ColorPicker
        Inherits Control

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(ColorPicker), New FrameworkPropertyMetadata(GetType(ColorPicker)))
        End Sub

        Public Shared ReadOnly ColorProperty As DependencyProperty = DependencyProperty.Register(
            "Color", GetType(Color), GetType(ColorPicker),
            New FrameworkPropertyMetadata(Colors.Transparent, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                          Sub(d, e) DirectCast(d, ColorPicker).ShowColor()))

        Public Property Color As Color
            Get
                Return CType(GetValue(ColorProperty), Color)
            End Get
            Set(value As Color)
                SetValue(ColorProperty, value)
            End Set
        End Property

        Private _r, _g, _b As RangeBase
        Private _updating As Boolean

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            ' Three RGB sliders do the picking here, whereas the library's ColorPicker picks by
            ' hue and a saturation-brightness area.
            _r = TryCast(GetTemplateChild("PART_R"), RangeBase)
            _g = TryCast(GetTemplateChild("PART_G"), RangeBase)
            _b = TryCast(GetTemplateChild("PART_B"), RangeBase)
            For Each s In {_r, _g, _b}
                If s IsNot Nothing Then AddHandler s.ValueChanged, AddressOf Slider_Changed
            Next
            ShowColor()
        End Sub

        Private Sub ShowColor()
            If _updating OrElse _r Is Nothing OrElse _g Is Nothing OrElse _b Is Nothing Then Return
            _updating = True
            _r.Value = Color.R
            _g.Value = Color.G
            _b.Value = Color.B
            _updating = False
        End Sub

        Private Sub Slider_Changed(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
            If _updating OrElse _r Is Nothing OrElse _g Is Nothing OrElse _b Is Nothing Then Return
            _updating = True
            Dim a As Byte = If(Color.A = 0, CByte(255), Color.A)
            Color = System.Windows.Media.Color.FromArgb(a, CByte(_r.Value), CByte(_g.Value), CByte(_b.Value))
            _updating = False
        End Sub
    End Class

    ''' <summary>
    ''' Hint text for input controls. A control with a hint gets an adorner that draws it inside the
    ''' field while the field is empty, and above it, smaller, once it holds a value or has focus.
    ''' </summary>
    Public NotInheritable Class HintAssist
        Private Sub New()
        End Sub

        Public Shared ReadOnly HintProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "Hint", GetType(Object), GetType(HintAssist), New FrameworkPropertyMetadata(Nothing, AddressOf OnHintChanged))

        Private Shared ReadOnly AdornerProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "HintAdorner", GetType(HintAdorner), GetType(HintAssist), New FrameworkPropertyMetadata(Nothing))

        Public Shared Sub SetHint(element As DependencyObject, value As Object)
            element.SetValue(HintProperty, value)
        End Sub

        Public Shared Function GetHint(element As DependencyObject) As Object
            Return element.GetValue(HintProperty)
        End Function

        Private Shared Sub OnHintChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim field = TryCast(d, Control)
            If field Is Nothing Then Return
            Dim adorner = TryCast(field.GetValue(AdornerProperty), HintAdorner)
            If adorner Is Nothing Then field.SetValue(AdornerProperty, New HintAdorner(field)) Else adorner.InvalidateVisual()
        End Sub

        Private Class HintAdorner
            Inherits Adorner

            Private _layer As AdornerLayer

            Public Sub New(field As Control)
                MyBase.New(field)
                IsHitTestVisible = False
                field.AddHandler(TextBoxBase.TextChangedEvent, New TextChangedEventHandler(Sub(s, e) InvalidateVisual()))
                field.AddHandler(Selector.SelectionChangedEvent, New SelectionChangedEventHandler(Sub(s, e) InvalidateVisual()))
                AddHandler field.IsKeyboardFocusWithinChanged, Sub(s, e) InvalidateVisual()
                AddHandler field.IsVisibleChanged, Sub(s, e) InvalidateVisual()
                AddHandler field.Loaded, Sub(s, e) Attach()
                AddHandler field.Unloaded, Sub(s, e) Detach()
                If field.IsLoaded Then Attach()
            End Sub

            Private Sub Attach()
                If _layer IsNot Nothing Then Return
                _layer = AdornerLayer.GetAdornerLayer(AdornedElement)
                _layer?.Add(Me)
            End Sub

            Private Sub Detach()
                _layer?.Remove(Me)
                _layer = Nothing
            End Sub

            Private Shared Function IsEmpty(field As Control) As Boolean
                If TypeOf field Is TimePicker Then Return Not DirectCast(field, TimePicker).SelectedTime.HasValue
                If TypeOf field Is ComboBox Then Return String.IsNullOrEmpty(DirectCast(field, ComboBox).Text)
                If TypeOf field Is DatePicker Then Return Not DirectCast(field, DatePicker).SelectedDate.HasValue
                ' A PasswordBox, or any other control not named above, counts as empty every time,
                ' so its hint stays inside the field whenever it is unfocused, even after input.
                ' The library hides a PasswordBox hint once a password is typed.
                Return String.IsNullOrEmpty(TryCast(field, TextBox)?.Text)
            End Function

            Protected Overrides Sub OnRender(dc As DrawingContext)
                Dim field = DirectCast(AdornedElement, Control)
                Dim hint = GetHint(field)
                If hint Is Nothing OrElse Not field.IsVisible Then Return
                ' Every hinted control floats its hint here once it has focus or a value. In the
                ' library only the floating-hint styles move the hint above the field, and the
                ' other styles hide it once the field has text.
                Dim floated = field.IsKeyboardFocusWithin OrElse Not IsEmpty(field)
                Dim text As New FormattedText(hint.ToString(), Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight,
                                              New Typeface(field.FontFamily, field.FontStyle, field.FontWeight, field.FontStretch),
                                              If(floated, field.FontSize * 0.75, field.FontSize), field.Foreground,
                                              VisualTreeHelper.GetDpi(Me).PixelsPerDip)
                If floated Then
                    Dim at As New Point(8, -text.Height / 2)
                    Dim paper = If(TryCast(field.TryFindResource("MaterialDesignPaper"), Brush), Brushes.White)
                    dc.DrawRectangle(paper, Nothing, New Rect(at.X - 2, at.Y, text.Width + 4, text.Height))
                    dc.DrawText(text, at)
                Else
                    dc.PushOpacity(0.56)
                    dc.DrawText(text, New Point(field.BorderThickness.Left + field.Padding.Left + 2, (field.ActualHeight - text.Height) / 2))
                    dc.Pop()
                End If
            End Sub
        End Class
    End Class

    ''' <summary>Text field decoration settings used by the stand-in text box styles.</summary>
    Public NotInheritable Class TextFieldAssist
        Private Sub New()
        End Sub

        Public Shared ReadOnly TextFieldCornerRadiusProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "TextFieldCornerRadius", GetType(CornerRadius), GetType(TextFieldAssist), New FrameworkPropertyMetadata(New CornerRadius(0)))

        Public Shared ReadOnly DecorationVisibilityProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "DecorationVisibility", GetType(Visibility), GetType(TextFieldAssist), New FrameworkPropertyMetadata(Visibility.Visible))

        Public Shared Sub SetTextFieldCornerRadius(element As DependencyObject, value As CornerRadius)
            element.SetValue(TextFieldCornerRadiusProperty, value)
        End Sub

        Public Shared Function GetTextFieldCornerRadius(element As DependencyObject) As CornerRadius
            Return CType(element.GetValue(TextFieldCornerRadiusProperty), CornerRadius)
        End Function

        Public Shared Sub SetDecorationVisibility(element As DependencyObject, value As Visibility)
            element.SetValue(DecorationVisibilityProperty, value)
        End Sub

        Public Shared Function GetDecorationVisibility(element As DependencyObject) As Visibility
            Return CType(element.GetValue(DecorationVisibilityProperty), Visibility)
        End Function
    End Class

End Namespace
