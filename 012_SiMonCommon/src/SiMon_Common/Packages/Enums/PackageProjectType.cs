/*
 * Enumerates project kinds with explicit values; Main is 0, the default value.
 */
namespace SiMon_Common.Packages.Enums;

public enum PackageProjectType
{
    Main = 0,
    Wpf = 1,
    Avalonia = 2,
    Xamarin = 3
}
