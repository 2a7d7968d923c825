Imports System.Windows

' Výchozí styly a šablony prvků (DefaultStyleKey) jsou v Themes/Generic.xaml této assembly.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
