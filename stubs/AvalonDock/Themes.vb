' Stand-in for AvalonDock written for TalvaVel: theme classes. They only mark a choice; the
' stand-in DockingManager draws with the ordinary WPF styles whatever theme is set.
Namespace AvalonDock.Themes

    ''' <summary>Base of the themes a DockingManager can hold.</summary>
    Public MustInherit Class Theme
        Inherits DependencyObject
    End Class

    Public Class MetroTheme
        Inherits Theme
    End Class

    Public Class Vs2013LightTheme
        Inherits Theme
    End Class

    Public Class Vs2013BlueTheme
        Inherits Theme
    End Class

End Namespace
