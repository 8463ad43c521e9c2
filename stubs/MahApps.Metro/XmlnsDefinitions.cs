// Stand-in for the MahApps.Metro package: only the members SiMon uses.
// The XAML of 010 uses xmlns:mah="http://metro.mahapps.com/winfx/xaml/controls" and clr-namespace:MahApps.Metro.Controls;assembly=MahApps.Metro.
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls")]
[assembly: XmlnsPrefix("http://metro.mahapps.com/winfx/xaml/controls", "mah")]
