' Stand-in for AvalonDock written for TalvaVel: maps the AvalonDock XAML namespace to this assembly.
<Assembly: XmlnsPrefix("https://github.com/Dirkster99/AvalonDock", "avalonDock")>
<Assembly: XmlnsDefinition("https://github.com/Dirkster99/AvalonDock", "AvalonDock")>
<Assembly: XmlnsDefinition("https://github.com/Dirkster99/AvalonDock", "AvalonDock.Layout")>
<Assembly: XmlnsDefinition("https://github.com/Dirkster99/AvalonDock", "AvalonDock.Controls")>
<Assembly: XmlnsDefinition("https://github.com/Dirkster99/AvalonDock", "AvalonDock.Themes")>
