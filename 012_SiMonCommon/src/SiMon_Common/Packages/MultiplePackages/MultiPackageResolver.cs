/*
 * Picks one package file for each entry of a LoadMultiplePackagesSettings. It validates the source
 * directory, gathers the package files through PackageFileFinder and groups them in a
 * PackageFileLookUp. It then resolves the entries in their configured order. Results and failures
 * travel as OneOf values, and the first failure replaces the whole list.
 */
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.Utility;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.MultiplePackages;

public class MultiPackageResolver : IMultiPackageResolver
{
    private readonly IExtendedLogger _Logger;

    public MultiPackageResolver(IExtendedLogger logger)
    {
        _Logger = logger;
    }

    public OneOf<List<FileInfo>, Error<ErrorData>> Resolve(LoadMultiplePackagesSettings settings)
    {
        var packages = FindPackages(settings);
        // The lookup is only built after the search succeeds, and a search error is passed back
        // unchanged.
        if (!packages.TryPickT0(out var availablePackages, out var error)) return error;
        var lookup = CreatePackageLookup(availablePackages);
        return ResolvePackageVersions(lookup, settings);
    }

    private static OneOf<List<FileInfo>, Error<ErrorData>> ResolvePackageVersions(PackageFileLookUp availablePackages, LoadMultiplePackagesSettings settings)
    {
        // Output order matches settings.Packages, and an empty Packages list yields an empty list.
        List<FileInfo> result = new();

        foreach (var packageSettings in settings.Packages)
        {
            string packageName = packageSettings.PackageName;
            // Lookup uses the lowercased name, so the entry "MyPkg" is searched as "mypkg". An
            // unknown name fails the entire call.
            string lookupKey = packageName.ToLower();
            if (!availablePackages.TryGetValue(lookupKey, out var versions)) return $"Found no package for entry {packageName}".AsError();

            var packageVersionResult = ResolvePackageVersion(versions, packageSettings);
            if (!packageVersionResult.TryPickT0(out var file, out var packageVersionErrorResult)) return packageVersionErrorResult;
            result.Add(file);
        }

        return result;
    }

    /// <summary>
    /// Precedence is fixed version, then UseLatestVersion, then preferred version, then latest. For
    /// example, with versions 1.0, 1.2 and 2.0, UseLatestVersion false and preferred 1.2, the 1.2
    /// file is returned. A preferred 1.5 falls through to 2.0, which must then meet the minimum.
    /// </summary>
    private static OneOf<FileInfo, Error<ErrorData>> ResolvePackageVersion(List<PackageFileAndNameInfo> availableVersions, LoadPackageSettings packageSettings)
    {
        string packageName = packageSettings.PackageName;
        if (availableVersions.Count == 0) return $"No version for {packageName} available".AsError();

        bool hasPreferredVersion = packageSettings.HasPreferredVersion;
        bool hasFixedVersion = packageSettings.HasFixVersion;

        if (hasFixedVersion)
        {
            var requiredVersion = packageSettings.FixVersion;
            // System.Version equality is exact, so 1.2 does not match 1.2.0. A fixed match skips
            // the minimum check.
            var match = availableVersions.FirstOrDefault(x => x.NameInfo.Version == requiredVersion);
            if (match == null) return $"Found no package file for {packageName} and version {requiredVersion}".AsError();
            return match.File;
        }

        if (packageSettings.UseLatestVersion)
        {
            return FetchLatestVersion(availableVersions, packageSettings);
        }

        if (hasPreferredVersion)
        {
            var requiredVersion = packageSettings.PreferredVersion;
            var match = availableVersions.FirstOrDefault(x => x.NameInfo.Version == requiredVersion);
            // A found preferred version is returned without the minimum check. Only the fallback
            // below applies it.
            if (match != null) return match.File;
        }

        return FetchLatestVersion(availableVersions, packageSettings);
    }

    private static OneOf<FileInfo, Error<ErrorData>> FetchLatestVersion(List<PackageFileAndNameInfo> availableVersions, LoadPackageSettings packageSettings)
    {
        // First cannot throw here because ResolvePackageVersion already rejected an empty list.
        // Equal versions keep their list order, since OrderByDescending is stable.
        var ordered = availableVersions.OrderByDescending(x => x.NameInfo.Version);
        var latestVersion = ordered.First();
        return CheckMinVersionRequirement(latestVersion, packageSettings);
    }

    private static OneOf<FileInfo, Error<ErrorData>> CheckMinVersionRequirement(PackageFileAndNameInfo fileAndInfo, LoadPackageSettings packageSettings)
    {
        (var file, var packageInfo) = fileAndInfo;
        if (!packageSettings.HasMinimumVersion) return file;
        var requiredVersion = packageSettings.MinimumVersion;
        // For example, a latest version of 2.0 with a minimum of 3.0 yields an error ending "(2.0
        // < 3.0)".
        if (packageInfo.Version < requiredVersion) return $"Package {packageInfo.PackageName} does not fulfill minimum package requirement ({packageInfo.Version} < {requiredVersion})".AsError();
        return file;
    }

    private static PackageFileLookUp CreatePackageLookup(IEnumerable<PackageFileAndNameInfo> packageFilesAndInfos)
    {
        // The collection initializer passes the whole sequence to one Add call.
        PackageFileLookUp result = new() { packageFilesAndInfos };
        return result;
    }

    private static OneOf<List<PackageFileAndNameInfo>, Error<ErrorData>> FindPackages(LoadMultiplePackagesSettings settings)
    {
        string? sourceDir = settings.PackageSource;
        if (string.IsNullOrWhiteSpace(sourceDir)) return "Invalid source directory".AsError();
        DirectoryInfo di = new DirectoryInfo(sourceDir);
        if (!di.Exists) return $"Source directory '{sourceDir}' does not exist".AsError();
        return PackageFileFinder.Find(sourceDir, settings.SearchRecursive);
    }
}
