/*
 * Folder and item names for the Avalonia project helper, which holds its styles and resources.
 */
namespace SiMon_Common.Packages;

public static class SpecialFiles
{
    public static class Avalonia
    {
        public const string ProjectHelperDirectory = "ProjectHelper";

        public const string ProjectHelperStyles = "Styles";
        public const string ProjectHelperResources = "Resources";
    }
}
