using System;
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Packages.ContentLoader;
using SiMon_Common.Packages.Models;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace SiMon_Common.Packages.Contracts;

/// <summary>
/// Overloads differ only in which inputs the caller already has; those without a cache instance
/// leave the choice of cache to the implementation, and every overload reports success as a single
/// bool.
/// </summary>
public interface IPackageLoader
{
    /// <summary>
    /// Loads a packages files into the application.
    /// This is the main method to use.
    /// </summary>
    /// <param name="filePath">The path to the package file to load</param>
    /// <param name="progress">Class to report progress</param>
    /// <returns>True if successfully loaded, else False.</returns>
    Task<bool> LoadPackage(string filePath, IProgress<clsDateString> progress);
    /// <summary>
    /// Loads a packages files into the application.
    /// This is the main method to use.
    /// </summary>
    /// <param name="importContainer">The container with the package file directory to load</param>
    /// <param name="progress">Class to report progress</param>
    /// <returns>True if successfully loaded, else False.</returns>
    Task<bool> LoadPackage(PackageImportContainer importContainer, IProgress<clsDateString> progress);
    /// <summary>
    /// Loads a packages files into the application.
    /// This is the main method to use.
    /// </summary>
    /// <remarks>Should be the highest priority methods</remarks>
    /// <param name="cacheInstance">The cache instance to load the package content into.</param>
    /// <param name="importContainer">The container wiith the package file directory to load</param>
    /// <param name="progress">Class to report progress</param>
    /// <returns>True if successfully loaded, else False.</returns>
    Task<bool> LoadPackage(clsCacheBase cacheInstance, PackageImportContainer importContainer, IProgress<clsDateString> progress);
    /// <summary>
    /// Loads a packages files into the application.
    /// This is the main method to use.
    /// </summary>
    /// <remarks>Should be the highest priority methods</remarks>
    /// <param name="cacheInstance">The cache instance to load the package content into.</param>
    /// <param name="importContainer">The container wiith the package file directory to load</param>
    /// <param name="settings">The settings determining loading functionality</param>
    /// <param name="progress">Class to report progress</param>
    /// <returns>True if successfully loaded, else False.</returns>
    Task<bool> LoadPackage(clsCacheBase cacheInstance, PackageImportContainer importContainer, PackageLoaderSettings settings, IProgress<clsDateString> progress);
    /// <summary>
    /// Loads a collection of packages into the application.
    /// This is the main method to use.
    /// </summary>
    /// <param name="filePaths">The collection of package file paths to load</param>
    /// <param name="progress">Class to report progress</param>
    /// <returns>True if successfully loaded, else False.</returns>
    Task<bool> LoadPackages(IEnumerable<string> filePaths, IProgress<clsDateString> progress);
    /// <summary>
    /// Loads a collection of packages into the application.
    /// This is the main method to use.
    /// </summary>
    /// <param name="cacheInstance">The cache instance to load the package content into.</param>
    /// <param name="filePaths">The collection of package file paths to load</param>
    /// <param name="progress">Class to report progress</param>
    /// <returns>True if successfully loaded, else False.</returns>
    Task<bool> LoadPackages(clsCacheBase cacheInstance, IEnumerable<string> filePaths, IProgress<clsDateString> progress);
    /// <summary>
    /// Loads a collection of packages into the application.
    /// This is the main method to use.
    /// </summary>
    /// <param name="importContainers">The collection of package file containers to load</param>
    /// <param name="progress">Class to report progress</param>
    /// <returns>True if successfully loaded, else False.</returns>
    Task<bool> LoadPackages(List<PackageImportContainer> importContainers, IProgress<clsDateString> progress);
    /// <summary>
    /// Loads a collection of packages into the application.
    /// This is the main method to use.
    /// </summary>
    /// <param name="importContainers">The collection of package file containers to load</param>
    /// <param name="cacheInstance">The cache instance to load the package content into.</param>
    /// <param name="progress">Class to report progress</param>
    /// <returns>True if successfully loaded, else False.</returns>
    Task<bool> LoadPackages(clsCacheBase cacheInstance, List<PackageImportContainer> importContainers, IProgress<clsDateString> progress);
    /// <summary>
    /// Loads a collection of packages into the application.
    /// This is the main method to use.
    /// </summary>
    /// <param name="cacheInstance">The cache instance to load the package content into.</param>
    /// <param name="extractedPackages">The collection of extracted packages to load</param>
    /// <param name="progress">Class to report progress</param>
    /// <returns>True if successfully loaded, else False.</returns>
    Task<bool> LoadPackages(clsCacheBase cacheInstance, IEnumerable<PackageExtraction> extractedPackages, IProgress<clsDateString> progress);
    /// <summary>
    /// This method will call the correct unloading methodology depending on the current cache mode in use 
    /// and any settings provided.
    /// </summary>
    /// <param name="package">The package containing the contents that needs to be unloaded</param>
    /// <param name="progress">Class to report progress</param>
    /// <returns>True if successfully unloaded, else False.</returns>
    Task<bool> UnloadPackage(InstalledPackage package, IProgress<clsDateString> progress);
}
