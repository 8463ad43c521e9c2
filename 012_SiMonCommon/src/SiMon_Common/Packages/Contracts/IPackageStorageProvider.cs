using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using SiMon_Common.Models;
using SiMon_Common.Packages.PackageStorage;

namespace SiMon_Common.Packages.Contracts;

/// <summary>
/// This needs to be used by anything that needs to maintain the list of installer packages, such as SiMon_Admin
/// </summary>
/// <remarks>
/// This interface supports the underlying application loading mode.
/// for instance, if running in Cache mode, the packages are automatically added to the clsGlobal.ApplicationCache object
/// and therefore are available to the user application in memory, that is added to the standard shared cache.
/// If running in File mode, the packages are added to the local machine cache, which is independent of the application process
/// and persists on the local machine disk storage, i.e. application mode that loads from the standard shared cache is not bound.
/// The installed packages can be viewed through the PackageUtilityView.
/// </remarks>
public interface IPackageStorageProvider
{
    /// <summary>
    /// Errors are raised as events rather than thrown, so callers that never subscribe will not see
    /// them.
    /// </summary>
    event EventHandler<PackageErrorEventArgs>? Errors;
    /// <summary>
    /// Raised when the installed set changes, letting views refresh without polling
    /// GetInstalledPackages.
    /// </summary>
    event EventHandler<PackagesChangedEventArgs>? InstalledPackagesChanged;
    /// <summary>
    /// Called inside the constructor for a concrete implementation class to initialise resources such as
    /// creating a database connection, retrieving paths, initialising collections, etc.
    /// </summary>
    Task InitialiseProvider();
    /// <summary>
    /// Gets the full list of installed packages from this provider.
    /// </summary>
    /// <returns>A dynamically created collection of the data</returns>
    Task<InstalledPackagesResult> GetInstalledPackages();
    /// <summary>
    /// Will add the package into the installed packages for provider.
    /// </summary>
    /// <param name="package">The <see cref="InstalledPackage"/> data to create or update</param>
    Task<InstalledPackageResult> AddOrUpdatePackage(InstalledPackage package);
    /// <summary>
    /// Will remove the package and update the 'Installed' flag to False for the package in the installed packages for provider.
    /// </summary>
    /// <param name="package">The <see cref="InstalledPackage"/> data to remove</param>
    Task<InstalledPackageResult> RemovePackage(InstalledPackage package);
    /// <summary>
    /// This is used for applying data corrections from an extraction.
    /// </summary>
    /// <param name="packages">The <see cref="InstalledPackage"/> collection to correct</param>
    Task<InstalledPackagesResult> CleanInstalledPackageCollection(List<InstalledPackage> packages);
    /// <summary>
    /// Clears the installed packages collection.
    /// </summary>
    Task ClearPackageCollection();
}
