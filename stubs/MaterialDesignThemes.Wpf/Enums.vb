' Stand-in for MaterialDesignThemes.Wpf (the MaterialDesignInXaml library), written for TalvaVel.
' Enumerations: icon kinds, colour zone modes and the primary palette colours.

Namespace MaterialDesignColors

    ''' <summary>The Material palette hues a BundledTheme can use as its primary colour.</summary>
    Public Enum PrimaryColor
        Red
        Pink
        Purple
        DeepPurple
        Indigo
        Blue
        LightBlue
        Cyan
        Teal
        Green
        LightGreen
        Lime
        Yellow
        Amber
        Orange
        DeepOrange
        Brown
        Grey
        BlueGrey
    End Enum

End Namespace

Namespace MaterialDesignThemes.Wpf

    ''' <summary>Icon names; the stand-in PackIcon draws a glyph for each.</summary>
    Public Enum PackIconKind
        None
        AlphaACircle
        AlphaACircleOutline
        ArrowCollapseAll
        ArrowExpandAll
        ArrowLeft
        ArrowRight
        ArrowRightBoldBox
        Calendar
        CalendarMonth
        Check
        ChevronLeft
        ChevronRight
        CircleBoxOutline
        CircleOutline
        CityVariantOutline
        Close
        CloseCircle
        EmailLockOutline
        Excavator
        FileClockOutline
        FilePdfBox
        FolderOpen
        FolderOutline
        Gavel
        Google
        HelpCircle
        HelpCircleOutline
        Home
        Magnify
        MagnifyMinusOutline
        MagnifyPlusOutline
        MedalOutline
        MicrosoftTeams
        MinusCircle
        Printer
        Refresh
        Soccer
        TableEdit
        ViewDashboardOutline
        ViewSplitHorizontal
        ViewSplitVertical
        Web
    End Enum

    ''' <summary>Which palette brushes a ColorZone paints itself with.</summary>
    Public Enum ColorZoneMode
        Standard
        Inverted
        PrimaryLight
        PrimaryMid
        PrimaryDark
        SecondaryLight
        SecondaryMid
        SecondaryDark
        Light
        Dark
        Custom
    End Enum

End Namespace
