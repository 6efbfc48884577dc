' Stand-in for the LiveCharts library, written for TalvaVel: the data types its charts take.
' Only what TalvaVel calls or sets is here.

Namespace LiveCharts

    ''' <summary>The values of one series; an observable list, so a chart can follow changes.</summary>
    Public Class ChartValues(Of T)
        Inherits ObservableCollection(Of T)
    End Class

    ''' <summary>The series a chart shows, in order.</summary>
    Public Class SeriesCollection
        Inherits ObservableCollection(Of Wpf.Series)
    End Class

    ''' <summary>One value of a series as a label function sees it.</summary>
    Public Class ChartPoint
        ''' <summary>The value.</summary>
        Public Property Y As Double
        ''' <summary>The value's share (0 to 1) of the sum of all series' values at the same position.</summary>
        Public Property Participation As Double
    End Class

End Namespace
