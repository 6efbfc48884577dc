' Stand-in for MaterialDesignThemes.Wpf (the MaterialDesignInXaml library), written for TalvaVel.
' BundledTheme: a resource dictionary holding the primary palette brushes.

Imports MaterialDesignColors

Namespace MaterialDesignThemes.Wpf

    ''' <summary>
    ''' Holds the primary brushes (PrimaryHue*Brush and MaterialDesign.Brush.Primary*) for PrimaryColor.
    ''' Changing PrimaryColor replaces the brushes, so DynamicResource users update.
    ''' </summary>
    Public Class BundledTheme
        Inherits ResourceDictionary

        ' Material palette shades per hue: 200 (light), 500 (mid), 700 (dark).
        Private Shared ReadOnly Shades As New Dictionary(Of PrimaryColor, UInteger()) From {
            {PrimaryColor.Red, {&HEF9A9AUI, &HF44336UI, &HD32F2FUI}},
            {PrimaryColor.Pink, {&HF48FB1UI, &HE91E63UI, &HC2185BUI}},
            {PrimaryColor.Purple, {&HCE93D8UI, &H9C27B0UI, &H7B1FA2UI}},
            {PrimaryColor.DeepPurple, {&HB39DDBUI, &H673AB7UI, &H512DA8UI}},
            {PrimaryColor.Indigo, {&H9FA8DAUI, &H3F51B5UI, &H303F9FUI}},
            {PrimaryColor.Blue, {&H90CAF9UI, &H2196F3UI, &H1976D2UI}},
            {PrimaryColor.LightBlue, {&H81D4FAUI, &H3A9F4UI, &H288D1UI}},
            {PrimaryColor.Cyan, {&H80DEEAUI, &HBCD4UI, &H97A7UI}},
            {PrimaryColor.Teal, {&H80CBC4UI, &H9688UI, &H796BUI}},
            {PrimaryColor.Green, {&HA5D6A7UI, &H4CAF50UI, &H388E3CUI}},
            {PrimaryColor.LightGreen, {&HC5E1A5UI, &H8BC34AUI, &H689F38UI}},
            {PrimaryColor.Lime, {&HE6EE9CUI, &HCDDC39UI, &HAFB42BUI}},
            {PrimaryColor.Yellow, {&HFFF59DUI, &HFFEB3BUI, &HFBC02DUI}},
            {PrimaryColor.Amber, {&HFFE082UI, &HFFC107UI, &HFFA000UI}},
            {PrimaryColor.Orange, {&HFFCC80UI, &HFF9800UI, &HF57C00UI}},
            {PrimaryColor.DeepOrange, {&HFFAB91UI, &HFF5722UI, &HE64A19UI}},
            {PrimaryColor.Brown, {&HBCAAA4UI, &H795548UI, &H5D4037UI}},
            {PrimaryColor.Grey, {&HEEEEEEUI, &H9E9E9EUI, &H616161UI}},
            {PrimaryColor.BlueGrey, {&HB0BEC5UI, &H607D8BUI, &H455A64UI}}
        }

        ''' <summary>
        ''' Indigo until set, and applied by the constructor so the brushes exist at once; the
        ''' library's PrimaryColor has no such default.
        ''' </summary>
        Private _primary As PrimaryColor = PrimaryColor.Indigo

        Public Sub New()
            ApplyPrimary()
        End Sub

        Public Property PrimaryColor As PrimaryColor
            Get
                Return _primary
            End Get
            Set(value As PrimaryColor)
                _primary = value
                ApplyPrimary()
            End Set
        End Property

        Private Sub ApplyPrimary()
            Dim s = Shades(_primary)
            SetPair("Light", ToColor(s(0)))
            SetPair("Mid", ToColor(s(1)))
            SetPair("Dark", ToColor(s(2)))
        End Sub

        Private Sub SetPair(shade As String, c As Color)
            Dim back = MakeBrush(c)
            Dim fore = MakeBrush(ForegroundFor(c))
            Me($"PrimaryHue{shade}Brush") = back
            Me($"PrimaryHue{shade}ForegroundBrush") = fore
            Dim key = If(shade = "Mid", "MaterialDesign.Brush.Primary", "MaterialDesign.Brush.Primary." & shade)
            Me(key) = back
            Me(key & ".Foreground") = fore
        End Sub

        Private Shared Function ToColor(rgb As UInteger) As Color
            Return System.Windows.Media.Color.FromRgb(CByte((rgb >> 16) And &HFFUI), CByte((rgb >> 8) And &HFFUI), CByte(rgb And &HFFUI))
        End Function

        ''' <summary>
        ''' Picks the text colour by luminance with a 0.62 cut-off (a grey of 128,128,128 gives
        ''' about 0.50, so white); the library instead takes each hue's foreground from its swatch
        ''' data.
        ''' </summary>
        Private Shared Function ForegroundFor(c As Color) As Color
            Dim luminance = (0.299 * c.R + 0.587 * c.G + 0.114 * c.B) / 255.0
            Return If(luminance > 0.62, System.Windows.Media.Color.FromArgb(&HDD, 0, 0, 0), Colors.White)
        End Function

        Private Shared Function MakeBrush(c As Color) As SolidColorBrush
            Dim b As New SolidColorBrush(c)
            b.Freeze()
            Return b
        End Function
    End Class

End Namespace
