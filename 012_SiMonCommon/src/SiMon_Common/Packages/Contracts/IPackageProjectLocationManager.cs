/*
 * Declares path lookups for package projects under a root directory: listing package directories
 * per project kind, and building project, content and relative paths from a root, a project or
 * content type and a package name. Every member except GetPathRelativeToSimonRoot takes an
 * optional pathVersion that is 2 when omitted.
 */
using System.Collections.Generic;
using System.IO;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.Contracts;

public interface IPackageProjectLocationManager
{
    /// <summary>
    /// These three directory listings have identical signatures and take the same root path and
    /// pathVersion inputs.
    /// </summary>
    IEnumerable<DirectoryInfo> GetMainPackageDirectories(string rootPath, int pathVersion = 2);
    
    IEnumerable<DirectoryInfo> GetWPFPackageDirectories(string rootPath, int pathVersion = 2);
    
    IEnumerable<DirectoryInfo> GetAvaloniaPackageDirectories(string rootPath, int pathVersion = 2);

    string GetProjectRootDirectory(string simonRootPath, PackageProjectType projectType, int pathVersion = 2);

    string GetProjectDirectory(string simonRootPath, PackageProjectType projectType, string packageName, int pathVersion = 2);

    string GetPackageContentDirectory(string simonRootPath, PackageContentExportInformation contentInfo, string packageName, int pathVersion = 2);

    /// <summary>
    /// This overload takes the content type directly instead of a PackageContentExportInformation
    /// object.
    /// </summary>
    string GetPackageContentDirectory(string simonRootPath, PackageContentType contentType, string packageName, int pathVersion = 2);

    string GetProjectName(PackageContentType contentType, string packageName, int pathVersion = 2);

    string GetRelativeContentPathFromProjectRoot(string simonRootPath, PackageContentType contentType, string packageName, int pathVersion = 2);

    string GetRelativePathFromOneProjectToAnother(string simonRootPath, PackageProjectType sourceProjectType, string sourcePackageName, PackageProjectType targetProjectType, string targetPackageName, int pathVersion = 2);

    string GetPathRelativeToSimonRoot(string sourcePath, string simonRoot);
}
