/*
 * Contract for checking package dependencies against the installed set. It reports missing
 * dependencies for a package description, for one import container or for several, returning
 * either the list of missing items or a marker for none. It also finds installed packages that
 * depend on a given one, detects downgrades, and orders several imports. Progress messages go to
 * the supplied reporter.
 */
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Packages.CacheUpdate;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.Contracts
{
    public interface IPackageDependencyChecker
    {
        /// <summary>
        /// Three overloads cover an already described package, one pending import, and a batch of
        /// imports.
        /// </summary>
        PackageDependencyResult CheckForMissingDependencies(List<InstalledPackage> installedPackages, 
            clsPaketBeschreibung packageInfo,
            IProgress<clsDateString> progress);

        PackageDependencyResult CheckForMissingDependencies(List<InstalledPackage> installedPackages, 
            PackageImportContainer importContainer,
            IProgress<clsDateString> progress);

        PackageDependencyResult CheckForMissingDependencies(List<InstalledPackage> installedPackages,
            List<PackageImportContainer> importContainers,
            IProgress<clsDateString> progress);

        List<InstalledPackage> FindDependentPackages(List<InstalledPackage> packages,
            InstalledPackage searchPackage);

        bool IsPackageDowngrade(List<InstalledPackage> installedPackages,
            clsPaketBeschreibung packageInfo,
            IProgress<clsDateString> progress);

        bool IsPackageDowngrade(List<InstalledPackage> installedPackages,
                PackageImportContainer importContainer,
                IProgress<clsDateString> progress);

        /// <summary>
        /// Returns the import containers reordered, presumably so that dependencies come before the
        /// packages that need them.
        /// </summary>
        List<PackageImportContainer> BringIntoCorrectOrder(List<InstalledPackage> installedPackages,
            List<PackageImportContainer> importContainers,
            IProgress<clsDateString> progress);
    }
}
