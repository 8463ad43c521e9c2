/*
 * Packs a source directory into a package archive and extracts package files to a chosen or
 * temporary directory.
 */
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.Contracts
{
    public interface IPackageFileArchiver
    {
        SuccessOrError CreateArchive(string sourceDirectory, string targetDirectory, PackageInformation packageInfo);
        ExtractionResult ExtractPackage(string packageFilePath, string targetDirectory);
        ExtractionResult ExtractPackageToTempDirectory(string packageFilePath);
    }
}
