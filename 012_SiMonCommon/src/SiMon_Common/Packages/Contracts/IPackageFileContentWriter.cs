/*
 * Writes one source file into a package target directory and returns true when it succeeds.
 */
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.Contracts
{
    public interface IPackageFileContentWriter
    {
        bool WriteFileContent(string sourceFilePath, string targetDirectory,
            PackageInformation packageInfo, PackageContentExportInformation exportInfo);
    }
}
