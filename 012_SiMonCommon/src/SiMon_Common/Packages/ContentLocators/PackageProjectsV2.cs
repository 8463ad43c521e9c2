/*
 * Resolves package project and content paths for a layout where every package project is a sibling
 * folder under <simonRoot>/SiMon_Packages/PackageProjects. A package Foo has a main project Foo
 * plus platform projects named Foo.WPF, Foo.XAMARIN and Foo.Avalonia. Content lives in
 * <project>/<DirectoryName>, with DirectoryName taken from ExportInformationItems. Directory
 * listings tell main projects from platform projects by the dot in the folder name. Public methods
 * turn the SiMon root into the packages root and hand it to private helpers that map content or
 * project types to project names; unsupported types raise InvalidOperationException.
 */
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;

using SiMon_Classes;

namespace SiMon_Common.Packages.ContentLocators;
public class PackageProjectsV2 : IPackageProjectLocator
{
    private readonly IExtendedLogger _Logger;

    public PackageProjectsV2(IExtendedLogger logger)
    {
        _Logger = logger;
    }

    public int Version => 2;

    public IEnumerable<DirectoryInfo> GetMainPackageDirectories(string rootPath)
    {
        var packagesRootPath = GetPackageRootPath(rootPath);
        return GetAllMainPackageDirectories(packagesRootPath);
    }

    public IEnumerable<DirectoryInfo> GetAvaloniaPackageDirectories(string rootPath)
    {
        var packagesRootPath = GetPackageRootPath(rootPath);
        return GetFilteredPackageDirectories(packagesRootPath, ".avalonia");
    }

    public IEnumerable<DirectoryInfo> GetWPFPackageDirectories(string rootPath)
    {
        var packagesRootPath = GetPackageRootPath(rootPath);
        return GetFilteredPackageDirectories(packagesRootPath, ".wpf");
    }

    /// <summary>
    /// Platform projects carry a dotted suffix, so dropping every folder whose name contains '.'
    /// leaves only main projects. A missing PackageProjects folder is logged and gives an empty
    /// sequence.
    /// </summary>
    private IEnumerable<DirectoryInfo> GetAllMainPackageDirectories(string packagesRootPath)
    {
        var pkgP = GetPackagesDirectory(packagesRootPath);
        DirectoryInfo directory = new(pkgP);
        if (!directory.Exists)
        {
            _Logger.LogError("Package directory does not exist: " + pkgP);
            return [];
        }

        return directory.GetDirectories()
                        .Where(directory => !directory.Name.Contains('.'));
    }

    /// <summary>
    /// Keeps subfolders whose names contain the filter text as tested by ContainsInvariant. The
    /// folder is listed at call time, but the filtering runs only when the result is enumerated.
    /// </summary>
    private IEnumerable<DirectoryInfo> GetFilteredPackageDirectories(string packagesRootPath, string filter)
    {
        var pkgP = GetPackagesDirectory(packagesRootPath);
        DirectoryInfo directory = new(pkgP);
        if (!directory.Exists)
        {
            _Logger.LogError("Package directory does not exist: " + pkgP);
            return [];
        }

        return directory.GetDirectories()
                        .Where(directory => directory.Name.ContainsInvariant(filter));
    }

    /// <summary>
    /// A content type without export information throws before any path is built.
    /// </summary>
    public string GetPackageContentDirectory(string simonRootPath, PackageContentType contentType, string packageName)
    {
        if (!ExportInformationItems.AsDictionary().TryGetValue(contentType, out var exportContentInfo))
            throw new InvalidOperationException($"Found no export content information for content type {contentType}");

        return GetPackageContentDirectory(simonRootPath, exportContentInfo, packageName);
    }

    /// <summary>
    /// The result is
    /// &lt;packagesRoot&gt;/PackageProjects/&lt;projectName&gt;/&lt;DirectoryName&gt;. For example,
    /// root C:\S with WpfSchema and package Foo gives
    /// C:\S\SiMon_Packages\PackageProjects\Foo.WPF\&lt;WpfSchema's DirectoryName&gt;.
    /// </summary>
    public string GetPackageContentDirectory(string simonRootPath, PackageContentExportInformation contentInfo, string packageName)
    {
        var packagesRootPath = GetPackageRootPath(simonRootPath);
        return GetPackagePathForContentType(packagesRootPath, contentInfo, packageName);
    }

    public string GetProjectName(PackageContentType contentType, string packageName)
    {
        return GetPackageProjectName(contentType, packageName);
    }

    /// <summary>
    /// All projects share the PackageProjects folder as their root, so projectType does not change
    /// the result.
    /// </summary>
    public string GetProjectRootDirectory(string simonRootPath, PackageProjectType projectType)
    {
        var packagesRootPath = GetPackageRootPath(simonRootPath);
        return GetPackagesDirectory(packagesRootPath);
    }

    /// <summary>
    /// The project root is the project folder itself, and the content directory sits one
    /// DirectoryName below it. So the result is just that DirectoryName, with no package name in
    /// it.
    /// </summary>
    public string GetRelativeContentPathFromProjectRoot(string simonRootPath, PackageContentType contentType, string packageName)
    {
        var packagesRootPath = GetPackageRootPath(simonRootPath);
        var projectRootDirectory = GetPackagePathForContentType(packagesRootPath, contentType, packageName);
        var contentDirectory = GetPackageContentDirectory(simonRootPath, contentType, packageName);

        return Path.GetRelativePath(projectRootDirectory, contentDirectory);
    }

    /// <summary>
    /// Project directories are sibling folders, so the path goes one level up and across. For
    /// example, Main Foo to Avalonia Foo gives ..\Foo.Avalonia.
    /// </summary>
    public string GetRelativePathFromOneProjectToAnother(string simonRootPath, PackageProjectType sourceProjectType, string sourcePackageName, PackageProjectType targetProjectType, string targetPackageName)
    {
        var from = GetProjectDirectory(simonRootPath, sourceProjectType, sourcePackageName);
        var to = GetProjectDirectory(simonRootPath, targetProjectType, targetPackageName);

        return Path.GetRelativePath(from, to);
    }
    
    public string GetProjectDirectory(string simonRootPath, PackageProjectType projectType, string packageName)
    {
        var packagesRootPath = GetPackageRootPath(simonRootPath);

        return GetPackagePathForProjectType(packagesRootPath, projectType, packageName);
    }

    /// <summary>
    /// Each project type is represented by one of its content types, which is enough to derive the
    /// project folder name, without a content subfolder.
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
    /// Appends the content DirectoryName to the project folder of the content type recorded in the
    /// export information.
    /// </summary>
    private static string GetPackagePathForContentType(string packagesRootPath, PackageContentExportInformation contentInfo, string packageName)
    {
        var type = contentInfo.PackageContentType;
        var dirName = contentInfo.DirectoryName;

        var basePath = GetPackagePathForContentType(packagesRootPath, type, packageName);
        return Path.Combine(basePath, dirName);
    }

    /// <summary>
    /// If the project name is null, empty or whitespace, an empty string comes back, and the
    /// overload above then returns the DirectoryName alone. This happens only for main-project
    /// types given such a package name.
    /// </summary>
    private static string GetPackagePathForContentType(string packagesRootPath, PackageContentType contentType, string packageName)
    {
        var pkgP = GetPackagesDirectory(packagesRootPath);
        var projectName = GetPackageProjectName(contentType, packageName);
        if (string.IsNullOrWhiteSpace(projectName))
            return string.Empty;

        return Path.Combine(pkgP, projectName);
    }

    /// <summary>
    /// Platform projects take the package name plus a fixed suffix. A null package name becomes
    /// empty for main-project types, while for platform types the concatenation yields the bare
    /// suffix, such as ".WPF".
    /// </summary>
    private static string GetPackageProjectName(PackageContentType contentType, string packageName)
    {
        string projectName = string.Empty;
        switch (contentType)
        {
            case PackageContentType.Macro
                or PackageContentType.MacroTemplate
                or PackageContentType.CommonMacroCode
                or PackageContentType.MacroEditorPage
                or PackageContentType.Image
                or PackageContentType.MarkdownFile:
                projectName = packageName ?? "";
                break;

            case PackageContentType.WpfSchema
                or PackageContentType.WpfStyle:
                projectName = packageName + ".WPF";
                break;

            case PackageContentType.XamarinSchema
                or PackageContentType.XamarinStyle:
                projectName = packageName + ".XAMARIN";
                break;
            
            case PackageContentType.AvaloniaSchema
                or PackageContentType.AvaloniaResource
                or PackageContentType.AvaloniaMergedResources
                or PackageContentType.AvaloniaStyle 
                or PackageContentType.AvaloniaMergedStyles:
                projectName = packageName + ".Avalonia";
                break;

            default:
                throw new InvalidOperationException($"Unsupported package type: {contentType}");
        };
        return projectName;
    }

    private static string GetPackageRootPath(string simonRootPath)
    {
        return Path.Combine(simonRootPath, @"SiMon_Packages");
    }

    private static string GetPackagesDirectory(string packagesRootPath)
    {
        return Path.Combine(packagesRootPath, @"PackageProjects");
    }
}
