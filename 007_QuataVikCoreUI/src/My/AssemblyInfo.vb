Imports System.Windows

' Themes/Generic.xaml holds the resources the controls look up with ComponentResourceKey.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
