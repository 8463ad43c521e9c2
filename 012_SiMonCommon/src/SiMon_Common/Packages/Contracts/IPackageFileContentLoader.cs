/*
 * Loads package content from a file or from an existing extraction, or extracts a package and
 * loads its info.
 */
using SiMon_Classes;
using SiMon_Common.Packages.ContentLoader;

namespace SiMon_Common.Packages.Contracts
{
    public interface IPackageFileContentLoader
    {
        Task<PackageContentLoaderResult> LoadContent(string packageFilePath, IProgress<clsDateString>? progress = null);
        Task<PackageContentLoaderResult> LoadContentFromExtraction(PackageExtraction extraction, IProgress<clsDateString>? progress = null);
        Task<PackageExtractionResult> ExtractAndLoadInfo(string packageFilePath);
    }
}
