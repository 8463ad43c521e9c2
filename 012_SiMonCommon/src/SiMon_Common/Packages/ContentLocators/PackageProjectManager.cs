/*
 * Acts as a version switch for package path layouts. Each injected locator is keyed by its
 * Version, and every query is passed unchanged to the locator for the requested path version,
 * which defaults to 2. The manager holds no other state, so results depend entirely on the chosen
 * locator. GetPathRelativeToSimonRoot is the only method answered here without a locator.
 */
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace SiMon_Common.Packages.ContentLocators;

public class PackageProjectManager : IPackageProjectLocationManager
{
    private readonly Dictionary<int, IPackageProjectLocator> _Locators;

    public PackageProjectManager(IEnumerable<IPackageProjectLocator> locators)
    {
        // ToDictionary throws ArgumentException if two locators report the same Version, so each
        // version can be registered only once.
        _Locators = locators.ToDictionary(x => x.Version);
    }

    public string GetPathRelativeToSimonRoot(string sourcePath, string simonRoot)
    {
        // GetRelativePath returns the path that leads from sourcePath to simonRoot. For sourcePath
        // "C:\r\a\b" and simonRoot "C:\r" the result is "..\..".
        var relativePath = Path.GetRelativePath(sourcePath, simonRoot);
        return relativePath;
    }

    /// <summary>
    /// Each forwarding member indexes _Locators directly, so a version with no registered locator
    /// throws KeyNotFoundException instead of falling back to another version.
    /// </summary>
    public IEnumerable<DirectoryInfo> GetMainPackageDirectories(string rootPath, int pathVersion = 2)
        => _Locators[pathVersion].GetMainPackageDirectories(rootPath);

    public IEnumerable<DirectoryInfo> GetWPFPackageDirectories(string rootPath, int pathVersion = 2)
        => _Locators[pathVersion].GetWPFPackageDirectories(rootPath);

    public IEnumerable<DirectoryInfo> GetAvaloniaPackageDirectories(string rootPath, int pathVersion = 2)
        => _Locators[pathVersion].GetAvaloniaPackageDirectories(rootPath);

    /// <summary>
    /// This overload takes a content type and the next one takes a PackageContentExportInformation;
    /// both pass the root path and package name through as given.
    /// </summary>
    public string GetPackageContentDirectory(string simonRootPath, PackageContentType contentType, string packageName, int pathVersion = 2)
        => _Locators[pathVersion].GetPackageContentDirectory(simonRootPath, contentType, packageName);

    public string GetPackageContentDirectory(string simonRootPath, PackageContentExportInformation contentInfo, string packageName, int pathVersion = 2)
        => _Locators[pathVersion].GetPackageContentDirectory(simonRootPath, contentInfo, packageName);

    public string GetProjectName(PackageContentType contentType, string packageName, int pathVersion = 2)
        => _Locators[pathVersion].GetProjectName(contentType, packageName);

    public string GetProjectRootDirectory(string simonRootPath, PackageProjectType projectType, int pathVersion = 2)
        => _Locators[pathVersion].GetProjectRootDirectory(simonRootPath, projectType);

    public string GetRelativeContentPathFromProjectRoot(string simonRootPath, PackageContentType contentType, string packageName, int pathVersion = 2)
        => _Locators[pathVersion].GetRelativeContentPathFromProjectRoot(simonRootPath, contentType, packageName);

    public string GetRelativePathFromOneProjectToAnother(string simonRootPath, PackageProjectType sourceProjectType, string sourcePackageName, PackageProjectType targetProjectType, string targetPackageName, int pathVersion = 2)
        => _Locators[pathVersion].GetRelativePathFromOneProjectToAnother(simonRootPath, sourceProjectType, sourcePackageName, targetProjectType, targetPackageName);

    public string GetProjectDirectory(string simonRootPath, PackageProjectType projectType, string packageName, int pathVersion = 2)
        => _Locators[pathVersion].GetProjectDirectory(simonRootPath, projectType, packageName);
}
