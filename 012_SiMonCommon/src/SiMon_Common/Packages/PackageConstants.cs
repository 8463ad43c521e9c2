/*
 * Names of the files and extensions that make up a package, plus the marker lines that delimit
 * package-owned blocks inside shared files.
 */
namespace SiMon_Common.Packages;

public static class PackageConstants
{
    public const string PackageFileExtension = ".simonpackage";
    public const string MultiPackageFileExtension = ".simonmultipackage";
    public const string PackageContentInfoFile = "info.json";
    public const string PackageDescriptionInfoFile = "info.md";
    public const string PackageDependenciesFile = "dependencies.txt";
    public const string PackageVersionFile = "version.txt";
}

public static class PackageFileMetaInformation{ 

    public static class Vb
    {
        public const string DoNotOverride = "' donotoverride";

        public const string CommonMacroCodePackageStartFormat = "#Region \"{0}\"";
        public const string CommonMacroCodePackageEndFormat = "#End Region '\"{0}\"";
        /// <summary>
        /// Fill {0} with the package name before use. The pattern captures everything between the
        /// start and end region markers that StartFormat and EndFormat write, plus the surrounding
        /// whitespace. Because [\s\S]* is greedy, it spans from the first start marker to the last
        /// matching end marker.
        /// </summary>
        public const string CommonMacroCodeRegexFormatString = "[\\s]*#Region \"{0}\"([\\s\\S]*)#End Region '\"{0}\"[\\s]*";
    }

    public static class Xml
    {
        public const string DoNotOverride = "<!-- donotoverride -->";

        public const string TagFormat = "<!--TAGS:{0}-->";
        public const string DescriptionFormat = "<!--description:{0}-->";

        public const string XamlResourcePackageStartFormat = "<!--#region \"{0}\"-->";
        public const string XamlResourcePackageEndFormat = "<!--#endregion \"{0}\"-->";
        /// <summary>
        /// The XML counterpart of the VB pattern. It uses the same capture and greedy span between
        /// the comment-style region markers.
        /// </summary>
        public const string XamlResourceRegexFormatString =
            "[\\s]*<!--#region \"{0}\"-->([\\s\\S]*)<!--#endregion \"{0}\"-->[\\s]*";
    }

}
