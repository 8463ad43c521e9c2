/*
 * Creates packages, either all at once or from one description, and derives that description from
 * a directory.
 */
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.Contracts
{
    public interface IPackageFileCreator
    {
        bool CreateAllPackages();
        bool CreatePackage(PackageInformation packageInfo);
        PackageInformation CreatePackageInfoFromDirectory(DirectoryInfo directory);
    }
}
