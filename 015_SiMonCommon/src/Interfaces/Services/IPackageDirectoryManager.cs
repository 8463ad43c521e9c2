/*
 * Declares lookups of package folders below a SiMon root; the path lookups return either the found
 * value or an Error<ErrorData>, and the scans return a FoundPackageProjectsResult.
 */
using OneOf;
using OneOf.Types;
using SiMon_Common.ReturnValues;
using SiMon_Common.Services;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Finds the package project folders below a SiMon root.
/// </summary>
public interface IPackageDirectoryManager
{
    OneOf<DirectoryInfo, Error<ErrorData>> GetLegacyPackagePath(DirectoryInfo simonRootDirectory);
    OneOf<DirectoryInfo, Error<ErrorData>> GetUpdatedPackagePath(DirectoryInfo simonRootDirectory);
    OneOf<string, Error<ErrorData>> FindRelativePathToSimonRoot(DirectoryInfo simonRoot, DirectoryInfo packageDirectory);
    /// <summary>
    /// The root comes as a path string or as a DirectoryInfo; FindPackageProjectsInDirectory also
    /// names the packages folder to scan.
    /// </summary>
    FoundPackageProjectsResult FindPackageProjectsFromRoot(string simonRootPath);
    FoundPackageProjectsResult FindPackageProjectsFromRoot(DirectoryInfo simonRootDirectory);
    FoundPackageProjectsResult FindPackageProjectsInDirectory(DirectoryInfo simonRootDirectory, DirectoryInfo packageProjectsDirectory);
}
