' Stand-in for the LiveCharts.Wpf library, written for TalvaVel: chart controls and series.
' The charts draw no graphics; they list each series as a colour swatch, its title and its
' label (LabelPoint when DataLabels is on, else the value), which is enough for the program's
' statistics panel. Only what TalvaVel calls or sets is here.

Namespace LiveCharts.Wpf

    ''' <summary>A series of values with its look and its label function.</summary>
    Public MustInherit Class Series
        Public Property Title As String
        Public Property Values As IList
        Public Property DataLabels As Boolean
        Public Property LabelPoint As Func(Of ChartPoint, String)
        Public Property Fill As Brush
        Public Property Stroke As Brush
        Public Property StrokeThickness As Double
        Public Property Foreground As Brush
        Public Property FontSize As Double = 12
        Public Property FontWeight As FontWeight = FontWeights.Normal
    End Class

    ''' <summary>A slice of a pie chart.</summary>
    Public Class PieSeries
        Inherits Series
    End Class

    ''' <summary>A horizontal bar stacked on the bars of the other series.</summary>
    Public Class StackedRowSeries
        Inherits Series
    End Class

    ''' <summary>An axis of a cartesian chart.</summary>
    Public Class Axis
        Public Property MinValue As Double = Double.NaN
        Public Property MaxValue As Double = Double.NaN
        Public Property LabelFormatter As Func(Of Double, String)
    End Class

    ''' <summary>The axes of one direction of a cartesian chart.</summary>
    Public Class AxesCollection
        Inherits ObservableCollection(Of Axis)
    End Class

    ''' <summary>What both charts share: the series and their text rendering.</summary>
    Public MustInherit Class Chart
        Inherits FrameworkElement

        Private _series As SeriesCollection

        Protected Sub New()
            Series = New SeriesCollection()
        End Sub

        ''' <summary>The series shown. Never Nothing after construction unless set so.</summary>
        Public Property Series As SeriesCollection
            Get
                Return _series
            End Get
            Set(value As SeriesCollection)
                If _series IsNot Nothing Then RemoveHandler _series.CollectionChanged, AddressOf OnContentChanged
                _series = value
                If _series IsNot Nothing Then AddHandler _series.CollectionChanged, AddressOf OnContentChanged
                OnContentChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>What would show over a hovered point; kept, not shown by this stand-in.</summary>
        Public Property DataTooltip As Object

        Private Sub OnContentChanged(sender As Object, e As EventArgs)
            InvalidateMeasure()
            InvalidateVisual()
        End Sub

        ''' <summary>One text line per value: "title: label".</summary>
        Private Iterator Function Lines() As IEnumerable(Of (Series As Series, Text As FormattedText))
            If _series Is Nothing Then Return
            Dim dpi = VisualTreeHelper.GetDpi(Me).PixelsPerDip
            For Each s In _series
                If s Is Nothing OrElse s.Values Is Nothing Then Continue For
                For i = 0 To s.Values.Count - 1
                    Dim y = ToDouble(s.Values(i))
                    Dim total = 0.0
                    For Each other In _series
                        If other IsNot Nothing AndAlso other.Values IsNot Nothing AndAlso i < other.Values.Count Then
                            total += ToDouble(other.Values(i))
                        End If
                    Next
                    Dim point As New ChartPoint With {.Y = y, .Participation = If(total = 0, 0, y / total)}
                    Dim label = If(s.DataLabels AndAlso s.LabelPoint IsNot Nothing, s.LabelPoint(point), y.ToString(CultureInfo.CurrentCulture))
                    Dim text = $"{s.Title}: {label?.Replace(Environment.NewLine, " ").Trim()}"
                    Yield (s, New FormattedText(text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
                                                New Typeface(New FontFamily("Meiryo UI"), FontStyles.Normal, s.FontWeight, FontStretches.Normal),
                                                If(s.FontSize > 0, s.FontSize, 12), If(s.Foreground, Brushes.Black), dpi))
                Next
            Next
        End Function

        Private Shared Function ToDouble(value As Object) As Double
            Try
                Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
            Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                Return 0
            End Try
        End Function

        Private Const Swatch As Double = 12

        Protected Overrides Function MeasureOverride(availableSize As Size) As Size
            Dim w = 0.0, h = 0.0
            For Each line In Lines()
                w = Math.Max(w, Swatch + 4 + line.Text.Width)
                h += Math.Max(Swatch, line.Text.Height) + 2
            Next
            Return New Size(w, h)
        End Function

        Protected Overrides Sub OnRender(dc As DrawingContext)
            MyBase.OnRender(dc)
            Dim top = 0.0
            For Each line In Lines()
                Dim rowHeight = Math.Max(Swatch, line.Text.Height)
                Dim pen = If(line.Series.Stroke Is Nothing OrElse line.Series.StrokeThickness <= 0, Nothing, New Pen(line.Series.Stroke, line.Series.StrokeThickness))
                dc.DrawRectangle(If(line.Series.Fill, Brushes.Gray), pen, New Rect(0, top + (rowHeight - Swatch) / 2, Swatch, Swatch))
                dc.DrawText(line.Text, New Point(Swatch + 4, top + (rowHeight - line.Text.Height) / 2))
                top += rowHeight + 2
            Next
        End Sub

    End Class

    ''' <summary>A pie (doughnut when InnerRadius is above 0) chart.</summary>
    Public Class PieChart
        Inherits Chart

        ''' <summary>The radius of the hole in the middle; kept, not drawn by this stand-in.</summary>
        Public Property InnerRadius As Double
    End Class

    ''' <summary>A chart on X and Y axes.</summary>
    Public Class CartesianChart
        Inherits Chart

        ''' <summary>The horizontal axes; kept, not drawn by this stand-in.</summary>
        Public ReadOnly Property AxisX As New AxesCollection()
    End Class

End Namespace
