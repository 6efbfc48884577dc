' Stand-in for MaterialDesignThemes.Wpf (the MaterialDesignInXaml library), written for TalvaVel.
<Assembly: System.Windows.ThemeInfo(System.Windows.ResourceDictionaryLocation.None, System.Windows.ResourceDictionaryLocation.SourceAssembly)>
<Assembly: System.Windows.Markup.XmlnsDefinition("http://materialdesigninxaml.net/winfx/xaml/themes", "MaterialDesignThemes.Wpf")>
<Assembly: System.Windows.Markup.XmlnsDefinition("http://materialdesigninxaml.net/winfx/xaml/themes", "MaterialDesignColors")>
<Assembly: System.Windows.Markup.XmlnsPrefix("http://materialdesigninxaml.net/winfx/xaml/themes", "materialDesign")>
