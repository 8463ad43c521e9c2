/*
 * Contract for finding package project folders and building paths inside a package tree. It lists
 * main, WPF and Avalonia package directories below a root, and it computes project, content and
 * relative paths from the root, a project or content type, and a package name. Version identifies
 * which layout an implementation serves.
 */
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.ContentLocators
{
    public interface IPackageProjectLocator
    {
        int Version { get; }

        IEnumerable<DirectoryInfo> GetMainPackageDirectories(string rootPath);

        IEnumerable<DirectoryInfo> GetWPFPackageDirectories(string rootPath);

        IEnumerable<DirectoryInfo> GetAvaloniaPackageDirectories(string rootPath);

        string GetProjectRootDirectory(string simonRootPath, PackageProjectType projectType);
        string GetProjectDirectory(string simonRootPath, PackageProjectType projectType, string packageName);

        /// <summary>
        /// There are two overloads. This one takes the full export information, and the next takes
        /// only a content type.
        /// </summary>
        string GetPackageContentDirectory(string simonRootPath, PackageContentExportInformation contentInfo, string packageName);
        string GetPackageContentDirectory(string simonRootPath, PackageContentType contentType, string packageName);

        string GetRelativeContentPathFromProjectRoot(string simonRootPath, PackageContentType contentType, string packageName);

        /// <summary>
        /// Gives the path from a source package project to a target one, for example to build a
        /// reference between two packages.
        /// </summary>
        string GetRelativePathFromOneProjectToAnother(string simonRootPath, PackageProjectType sourceProjectType, string sourcePackageName, PackageProjectType targetProjectType, string targetPackageName);

        string GetProjectName(PackageContentType contentType, string packageName);
    }
}
