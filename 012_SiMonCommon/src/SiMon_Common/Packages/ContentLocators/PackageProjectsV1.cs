/*
 * Resolves where package projects and their content folders live on disk in a layout where every
 * path hangs off <simonRoot>/SiMon_Packages. Main-project content (macros, WPF schemas and styles,
 * editor pages, images, markdown) sits under SiMon_Packages/SiMon_Packages/Pakete. Xamarin and
 * Avalonia content sits under SiMon_Packages.XAMARIN/Pakete and SiMon_Packages.Avalonia/Pakete.
 * Public methods first turn the SiMon root into the packages root. They then pass it through
 * private switches that pick a project root by content or project type, and append the package
 * name and the content type's DirectoryName from ExportInformationItems. Content or project types
 * outside those switches raise InvalidOperationException.
 */
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;

using SiMon_Classes;

namespace SiMon_Common.Packages.ContentLocators;
public class PackageProjectsV1 : IPackageProjectLocator
{
    private readonly IExtendedLogger _Logger;

    public PackageProjectsV1(IExtendedLogger logger)
    {
        _Logger = logger;
    }

    public int Version => 1;

    public IEnumerable<DirectoryInfo> GetMainPackageDirectories(string rootPath)
    {
        var packagesRootPath = GetPackageRootPath(rootPath);
        return GetMainPackageDirectoriesForV1(packagesRootPath);
    }
    
    /// <summary>
    /// WPF content lives in the main projects here, so the WPF package directories are the main
    /// package directories.
    /// </summary>
    public IEnumerable<DirectoryInfo> GetWPFPackageDirectories(string rootPath)
    {
        var packagesRootPath = GetPackageRootPath(rootPath);
        return GetMainPackageDirectoriesForV1(packagesRootPath);
    }

    public IEnumerable<DirectoryInfo> GetAvaloniaPackageDirectories(string rootPath)
    {
        var packagesRootPath = GetPackageRootPath(rootPath);
        return GetMainPackageDirectoriesForV1(packagesRootPath);
    }
    
    /// <summary>
    /// Returns every subdirectory of the main Pakete folder, one per package. A missing folder is
    /// logged and gives an empty array instead of an exception, so callers just see no packages.
    /// </summary>
    private DirectoryInfo[] GetMainPackageDirectoriesForV1(string packagesRootPath)
    {
        var mainPackageDirPath = GetMainPackageRootPath(packagesRootPath);
        DirectoryInfo directory = new(mainPackageDirPath);
        if (!directory.Exists)
        {
            _Logger.LogError("Package directory does not exist: " + mainPackageDirPath);
            return [];
        }

        return directory.GetDirectories();
    }

    /// <summary>
    /// A content type missing from ExportInformationItems throws here, before any path is built.
    /// </summary>
    public string GetPackageContentDirectory(string simonRootPath, PackageContentType contentType, string packageName)
    {
        if (!ExportInformationItems.AsDictionary().TryGetValue(contentType, out var exportContentInfo))
            throw new InvalidOperationException($"Found no export content information for content type {contentType}");

        return GetPackageContentDirectory(simonRootPath, exportContentInfo, packageName);
    }

    /// <summary>
    /// The result is &lt;packagesRoot&gt;/&lt;project
    /// root&gt;/Pakete/&lt;packageName&gt;/&lt;DirectoryName&gt;. For example, root C:\S with Macro
    /// and package Foo gives C:\S\SiMon_Packages\SiMon_Packages\Pakete\Foo\&lt;Macro's
    /// DirectoryName&gt;.
    /// </summary>
    public string GetPackageContentDirectory(string simonRootPath, PackageContentExportInformation contentInfo, string packageName)
    {
        var packagesRootPath = GetPackageRootPath(simonRootPath);
        return GetPackagePathForContentType(packagesRootPath, contentInfo, packageName);
    }

    /// <summary>
    /// Main-project content types map to the package name itself, while Xamarin and Avalonia types
    /// map to their fixed shared project names.
    /// </summary>
    public string GetProjectName(PackageContentType contentType, string packageName)
    {
        return GetPackageProjectName(contentType, packageName);
    }

    public string GetProjectRootDirectory(string simonRootPath, PackageProjectType projectType)
    {
        var packagesRootPath = GetPackageRootPath(simonRootPath);
        return GetProjectRootDirectoryForProjectType(packagesRootPath, projectType);
    }

    /// <summary>
    /// The project root is the Pakete folder for the content type, and the content directory lies
    /// below it at packageName/DirectoryName. So the result is, for example,
    /// Foo\&lt;DirectoryName&gt;.
    /// </summary>
    public string GetRelativeContentPathFromProjectRoot(string simonRootPath, PackageContentType contentType, string packageName)
    {
        var packagesRootPath = GetPackageRootPath(simonRootPath);
        var projectRootDirectory = GetPackagePathForContentType(packagesRootPath, contentType);
        var contentDirectory = GetPackageContentDirectory(simonRootPath, contentType, packageName);

        return Path.GetRelativePath(projectRootDirectory, contentDirectory);
    }

    /// <summary>
    /// Wpf shares the main root because WPF content is grouped with main-project content, while
    /// Xamarin and Avalonia have their own roots.
    /// </summary>
    private static string GetProjectRootDirectoryForProjectType(string packagesRootPath, PackageProjectType projectType)
    {
        return projectType switch
        {
            PackageProjectType.Main => GetMainPackageRootPath(packagesRootPath),
            PackageProjectType.Wpf => GetMainPackageRootPath(packagesRootPath),
            PackageProjectType.Avalonia => GetAvaloniaPackageRootPath(packagesRootPath),
            PackageProjectType.Xamarin => GetXamarinPackageRootPath(packagesRootPath),
            _ => throw new InvalidOperationException($"Unknown/unsupported project type: {projectType}")
        };
    }
    public string GetProjectDirectory(string simonRootPath, PackageProjectType projectType, string packageName)
    {
        var packagesRootPath = GetPackageRootPath(simonRootPath);

        return GetPackagePathForProjectType(packagesRootPath, projectType, packageName);
    }

    /// <summary>
    /// Each project type is represented by one content type, so a project directory is that type's
    /// full content directory, including the package name and the DirectoryName segment.
    /// </summary>
    private static string GetPackagePathForProjectType(string packagesRootPath, PackageProjectType projectType, string packageName)
    {
        return projectType switch
        {
            PackageProjectType.Main   => GetPackagePathForContentType(packagesRootPath, PackageContentType.Macro, packageName),
            PackageProjectType.Wpf    => GetPackagePathForContentType(packagesRootPath, PackageContentType.WpfSchema, packageName),
            PackageProjectType.Avalonia => GetPackagePathForContentType(packagesRootPath, PackageContentType.AvaloniaSchema, packageName),
            PackageProjectType.Xamarin => GetPackagePathForContentType(packagesRootPath, PackageContentType.XamarinSchema, packageName),
            _ => throw new InvalidOperationException($"Invalid project type: {projectType}")
        };
    }

    /// <summary>
    /// Throws for content types that have no entry in ExportInformationItems.
    /// </summary>
    private static string GetPackagePathForContentType(string packagesRootPath, PackageContentType contentType, string packageName)
    {
        if(!ExportInformationItems.AsDictionary().TryGetValue(contentType, out var contentInfo))
        {
            throw new InvalidOperationException($"Unsupported package type: {contentType}");
        }

        return GetPackagePathForContentType(packagesRootPath, contentInfo, packageName);
    }

    /// <summary>
    /// Picks the Pakete root from the content type recorded in the export information, then appends
    /// the package name and the DirectoryName.
    /// </summary>
    private static string GetPackagePathForContentType(string packagesRootPath, PackageContentExportInformation contentInfo, string packageName)
    {
        var type = contentInfo.PackageContentType;
        var dirName = contentInfo.DirectoryName;

        var basePath = GetPackagePathForContentType(packagesRootPath, type);
        if (string.IsNullOrWhiteSpace(basePath))
            return string.Empty;

        return Path.Combine(basePath, packageName, dirName);
    }

    /// <summary>
    /// Groups eight main-project content types, two Xamarin types and five Avalonia types under
    /// their Pakete roots; any other type throws.
    /// </summary>
    private static string GetPackagePathForContentType(string packagesRootPath, PackageContentType contentType)
    {
        return contentType switch
        {
            PackageContentType.Macro
            or PackageContentType.MacroTemplate
            or PackageContentType.CommonMacroCode
            or PackageContentType.WpfSchema
            or PackageContentType.WpfStyle
            or PackageContentType.MacroEditorPage
            or PackageContentType.Image
            or PackageContentType.MarkdownFile => GetMainPackageRootPath(packagesRootPath),
            
            PackageContentType.XamarinSchema
            or PackageContentType.XamarinStyle => GetXamarinPackageRootPath(packagesRootPath),

            PackageContentType.AvaloniaSchema
            or PackageContentType.AvaloniaResource
            or PackageContentType.AvaloniaMergedResources
            or PackageContentType.AvaloniaStyle 
            or PackageContentType.AvaloniaMergedStyles => GetAvaloniaPackageRootPath(packagesRootPath),

            _ => throw new InvalidOperationException($"Unsupported package type: {contentType}")
        };
    }

    /// <summary>
    /// Uses the same grouping as the switch above. Main-project types return the package name, with
    /// null turned into an empty string, while Xamarin and Avalonia types ignore packageName and
    /// return the shared project name.
    /// </summary>
    private static string GetPackageProjectName(PackageContentType contentType, string packageName)
    {
        string projectName = string.Empty;
        switch (contentType)
        {
            case PackageContentType.Macro
                or PackageContentType.MacroTemplate
                or PackageContentType.CommonMacroCode
                or PackageContentType.WpfSchema
                or PackageContentType.WpfStyle
                or PackageContentType.MacroEditorPage
                or PackageContentType.Image
                or PackageContentType.MarkdownFile:
                projectName = packageName ?? "";
                break;

            case PackageContentType.XamarinSchema
                or PackageContentType.XamarinStyle:
                projectName = XamarinPackageNameForV1;
                break;
            
            case PackageContentType.AvaloniaSchema
                or PackageContentType.AvaloniaResource
                or PackageContentType.AvaloniaMergedResources
                or PackageContentType.AvaloniaStyle 
                or PackageContentType.AvaloniaMergedStyles:
                projectName = AvaloniaPackageNameForV1;
                break;

            default:
                throw new InvalidOperationException($"Unsupported package type: {contentType}");
        };
        return projectName;
    }

    /// <summary>
    /// Every public path method starts from this folder under the SiMon root.
    /// </summary>
    private static string GetPackageRootPath(string simonRootPath)
    {
        return Path.Combine(simonRootPath, "SiMon_Packages");
    }

    /// <summary>
    /// The packages root already ends in SiMon_Packages, so main content ends up under
    /// SiMon_Packages/SiMon_Packages/Pakete.
    /// </summary>
    private static string GetMainPackageRootPath(string packagesRootPath)
    {
        return Path.Combine(packagesRootPath, @"SiMon_Packages", @"Pakete");
    }

    private static string GetXamarinPackageRootPath(string packagesRootPath)
    {
        return Path.Combine(packagesRootPath, XamarinPackageNameForV1, @"Pakete");
    }

    private static string GetAvaloniaPackageRootPath(string packagesRootPath)
    {
        return Path.Combine(packagesRootPath, AvaloniaPackageNameForV1, @"Pakete");
    }

    /// <summary>
    /// Both ends are full project directories ending in a content DirectoryName, so the path climbs
    /// out of the source's content, package, Pakete and project-root folders before descending. For
    /// example, Main Foo to Avalonia Bar, with one-segment DirectoryNames, gives
    /// ..\..\..\..\SiMon_Packages.Avalonia\Pakete\Bar\&lt;DirectoryName&gt;.
    /// </summary>
    public string GetRelativePathFromOneProjectToAnother(string simonRootPath, PackageProjectType sourceProjectType, string sourcePackageName, PackageProjectType targetProjectType, string targetPackageName)
    {
        var from = GetProjectDirectory(simonRootPath, sourceProjectType, sourcePackageName);
        var to = GetProjectDirectory(simonRootPath, targetProjectType, targetPackageName);

        return Path.GetRelativePath(from, to);
    }

    // Constants for Version 1 are easier to distinguish if they are verbose
    private static string XamarinPackageNameForV1 => "SiMon_Packages.XAMARIN";
    /// <summary>
    /// Serves both as the project name GetProjectName returns for Avalonia content and as the
    /// folder under the packages root that holds the Avalonia Pakete directory.
    /// </summary>
    private static string AvaloniaPackageNameForV1 => "SiMon_Packages.Avalonia";
}
