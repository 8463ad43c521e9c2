Imports System.Windows

' The default styles of the viewer's controls (XamlDisplay) are in Themes/Generic.xaml of this assembly.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
