/*
 * Format strings for string.Format. For example, ImportFormat with a namespace gives a VB Imports
 * line.
 */
namespace SiMon_Common.Packages;

public static class Namespaces
{
    public static class Vb
    {
        public const string ImportFormat = "Imports {0}";
    }

    public static class Projects
    {
        public const string AvaloniaPackageLibrary = "SiMon_Packages.Avalonia.{0}";
    }
}
