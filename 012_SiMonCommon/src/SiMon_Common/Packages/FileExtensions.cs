/*
 * File extensions are stored without a leading dot. WPF and Xamarin XAML both use "xaml", so the
 * extension alone cannot tell those two apart.
 */
namespace SiMon_Common.Packages;

public static class FileExtensions
{
    //vb
    public const string VbCodeFile = "vb";
    public const string VbXamlCodeFile = "xaml.vb";
    //xaml
    public const string WpfXamlFile = "xaml";
    public const string XamarinXamlFile = "xaml";
    public const string AvaloniaXamlFile = "axaml";
    public const string AvaloniaXamlCodeFile = "axaml.cs";
    //project
    public const string AvaloniaProjectFile = "csproj";
    //md
    public const string MarkdownFile = "md";
}
