/*
 * Resolves package paths for exporting content. It lists the main package directories, finds the
 * source path by content type or export information, and gives target paths for a package or for
 * one content item.
 */
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.Contracts
{
    public interface IExportToPackageFileContentLocator
    {
        IEnumerable<DirectoryInfo> GetMainPackageDirectories();

        string GetPackageSourcePath(PackageContentType contentType, string packageName);
        string GetPackageSourcePath(PackageContentExportInformation contentInfo, string packageName);

        string GetPackageTargetPathForContent(PackageContentExportInformation contentInfo, string packageName);
        string GetPackageTargetPath(string packageName);

    }
}
