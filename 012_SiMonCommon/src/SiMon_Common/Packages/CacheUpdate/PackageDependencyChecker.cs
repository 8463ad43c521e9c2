/*
 * Decides whether packages about to be installed have their declared dependencies met, orders a
 * batch of imports so each one follows what it needs, finds installed packages that depend on a
 * given one, and detects downgrades. Every public dependency check funnels into a private
 * CheckForMissingDependencies overload. That overload walks each dependency entry, parses its
 * version, lets TryCheckSpecialDependency handle the host entry, and then looks the name up among
 * the available packages. Results are either the shared NoMissingDependencies value or a list of
 * MissingDependency records. The host version is fetched from the injected service at each host
 * check, and no other state is kept between calls.
 */
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

using OneOf;
using OneOf.Types;

using SiMon_Common;
using SiMon_Common.Enums;
using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;

using SiMon_Classes;

namespace SiMon_Common.Packages.CacheUpdate;

/// <summary>
/// Implements the dependency checker contract; the only instance state is the host version service,
/// so one instance can serve repeated checks.
/// </summary>
public class PackageDependencyChecker : IPackageDependencyChecker
{
    private readonly IHostVersionService _HostVersionService;

    public PackageDependencyChecker(IHostVersionService hostVersionService)
    {
        _HostVersionService = hostVersionService;
    }

    /// <summary>
    /// Checks one package description against the installed set only; a null or empty dependency
    /// list is reported as nothing missing without looking at the installed list.
    /// </summary>
    public PackageDependencyResult CheckForMissingDependencies(List<InstalledPackage> installedPackages, clsPaketBeschreibung packageInfo, IProgress<clsDateString> progress)
    {
        List<PMdependencyEntry>? dependencies = packageInfo.dependencies;
        if (dependencies is null || dependencies.Count == 0)
            return ReturnValues.NoMissingDependencies.Default;

        return CheckForMissingDependencies(installedPackages, dependencies, progress);
    }

    /// <summary>
    /// Same as the description overload, but the dependency entries are read from the container's
    /// dictionary values and checked in that dictionary's enumeration order.
    /// </summary>
    public PackageDependencyResult CheckForMissingDependencies(List<InstalledPackage> installedPackages, PackageImportContainer importContainer, IProgress<clsDateString> progress)
    {
        List<PMdependencyEntry> dependencies = importContainer.Dependencies.Values.ToList();
        if (dependencies is null || dependencies.Count == 0)
            return ReturnValues.NoMissingDependencies.Default;

        return CheckForMissingDependencies(installedPackages, dependencies, progress);
    }

    /// <summary>
    /// Checks a whole import batch at once: a dependency counts as met if either an installed
    /// package or a package in the same batch satisfies it, so packages that depend on each other
    /// within the batch can pass together.
    /// </summary>
    public PackageDependencyResult CheckForMissingDependencies(List<InstalledPackage> installedPackages, List<PackageImportContainer> importContainers, IProgress<clsDateString> progress)
    {
        // First: Convert all installing Packages to a static list for checking.
        List<PMdependencyEntry> installingPackages = importContainers.Select(x => new PMdependencyEntry { package = x.PackageName, version = x.PackageVersion }).ToList();

        // Second: Check if each installing package has all dependencies resolved
        var distinctDependenciesToCheck = GetDistinctDependencies(importContainers).Select(x => new PMdependencyEntry { package = x.Key, version = x.Value.ToString() }).ToList();
        // The merged list carries only the highest requirement per name, so one check covers every
        // container that needs that package.
        PackageDependencyResult packageDependencyResult = CheckForMissingDependencies(installedPackages, installingPackages, distinctDependenciesToCheck, progress);


        return packageDependencyResult;
    }

    /// <summary>
    /// Merges the dependency entries of all containers into one requirement per package name,
    /// keeping the highest version. Names are matched by the dictionary's default case-sensitive
    /// comparer, so "Lib" and "lib" stay separate entries. An unparsable version throws here
    /// instead of being reported as a missing dependency.
    /// </summary>
    private static Dictionary<string, Version> GetDistinctDependencies(List<PackageImportContainer> importContainers)
    {
        var dependencies = importContainers.SelectMany(x => x.Dependencies.Values.ToList());

        var distinctDependencies = new Dictionary<string, Version>();
        foreach (var dependency in dependencies)
        {
            var dependencyName = dependency.package;
            if (!Version.TryParse(dependency.version, out var dependencyVersion))
                throw new InvalidOperationException("Failed to parse version " + dependency.version);

            // keep the highest required version per package
            if (distinctDependencies.TryGetValue(dependencyName, out var existingVersion))
            {
                // Version compares numerically per component: with "Lib" at 1.2 from one container
                // and 1.10 from another, 1.2 < 1.10, so 1.10 is kept, where a string comparison
                // would keep 1.2.
                if (existingVersion < dependencyVersion)
                    distinctDependencies[dependencyName] = dependencyVersion;
            }
            else
            {
                distinctDependencies[dependencyName] = dependencyVersion;
            }
        }

        return distinctDependencies;
    }

    /// <summary>
    /// Common shape for installed and already placed packages while BringIntoCorrectOrder grows its
    /// set of available packages.
    /// </summary>
    internal record PackageNameAndVersion(string Name, Version Version);

    /// <summary>
    /// Throws rather than skipping when an installed package has a blank name or no version, so
    /// BringIntoCorrectOrder fails as a whole on such an entry.
    /// </summary>
    private static PackageNameAndVersion Convert(InstalledPackage installedPackage)
    {
        var name = installedPackage.PackageName;
        var version = installedPackage.Version;
        if (string.IsNullOrWhiteSpace(name))
            throw new InvalidOperationException("Name is invalid");

        if (version is null)
            throw new InvalidOperationException("Version is invalid");

        return new PackageNameAndVersion(name, version);
    }

    /// <summary>
    /// Parses the container's version string; a container with a blank name or an unparsable
    /// version throws at the moment it is being placed in BringIntoCorrectOrder.
    /// </summary>
    private static PackageNameAndVersion Convert(PackageImportContainer container)
    {
        var name = container.PackageName;
        var versionString = container.PackageVersion;

        if (string.IsNullOrWhiteSpace(name))
            throw new InvalidOperationException("Name is invalid");

        if (!Version.TryParse(versionString, out var version))
            throw new InvalidOperationException("Version is invalid");

        return new PackageNameAndVersion(name, version);
    }

    /// <summary>
    /// Returns the containers in an order where each one's dependencies are met by installed
    /// packages plus the containers placed before it, and throws if some container can never be
    /// placed. Example: installed Core 1.0, batch A needing B 2.0, and B 2.0 needing Core 1.0; once
    /// B is placed, B 2.0 joins the available set, and a later pass can place A.
    /// </summary>
    public List<PackageImportContainer> BringIntoCorrectOrder(List<InstalledPackage> installedPackages, List<PackageImportContainer> importContainers, IProgress<clsDateString> progress)
    {
        List<PackageNameAndVersion> currentPackages = new List<PackageNameAndVersion>();
        // The available set starts with every installed package and grows as containers are
        // placed; Convert throws on an installed entry with a blank name or a missing version.
        currentPackages.AddRange(installedPackages.Select(Convert));

        // Ordered imports:
        List<PackageImportContainer> orderedContainers = new List<PackageImportContainer>();

        // dictionary to store resolved containers
        Dictionary<PackageImportContainer, bool> resolvedContainers = importContainers.ToDictionary(x => x, x => false);

        // maintain loop
        bool anyChange;
        // Each pass places at most one container and then rescans. The loop stops when nothing is
        // unresolved or when a pass places nothing, so it runs at most one pass per container plus
        // one.
        while (true)
        {
            anyChange = false;

            // loop threw packages
            var unresolvedContainers = resolvedContainers.Where(x => x.Value == false).Select(x => x.Key);
            // The query is lazy and is evaluated again here and in the foreach, so it reflects the
            // flags set in earlier passes.
            if (!unresolvedContainers.Any())
            {
                // all packages resolved
                break;
            }

            foreach (var container in unresolvedContainers)
            {
                // Only this container's own dependencies are checked, against installed packages
                // and containers placed earlier, not against the rest of the batch.
                List<PMdependencyEntry> dependencies = container.Dependencies.Select(x => x.Value).ToList();

                // Uses the resolved-set overload, so an unparsable dependency version or an unmet
                // "@Host" requirement appears as an entry in the result.
                var checkResult = CheckForMissingDependencies(currentPackages, dependencies, progress);
                // Whether the container is placed depends only on IsT0 of the result; the contents
                // of a missing-dependency list are not inspected.
                if (!checkResult.IsT0)
                {
                    // resolved, we need to add it to the list
                    if (TryAddContainerToOrderedList(container, ref orderedContainers, ref resolvedContainers, ref currentPackages))
                    {
                        // a package was added, this may now resolve others
                        anyChange = true;
                        // Leaves the scan right after a placement, so the next pass starts again
                        // from the first unresolved container with the enlarged available set.
                        // This also stops the lazy query from being enumerated further after its
                        // dictionary was changed.
                        break;
                    }
                }
            }

            // loop interruption if no changes happened
            if (!anyChange)
            {
                // A full pass placed nothing, so further passes would see the same state and
                // change nothing.
                break;
            }
        }

        // Reached with unplaced containers only after a pass placed nothing; the partial order is
        // discarded and the caller gets an exception instead.
        if (resolvedContainers.Any(x => x.Value == false))
            throw new InvalidOperationException("At least one dependency could not be resolved");

        return orderedContainers;
    }

    /// <summary>
    /// Marks the container as placed in all three structures together: it is appended to the order,
    /// flagged as resolved and added to the available set. It always reports a change.
    /// </summary>
    private static bool TryAddContainerToOrderedList(PackageImportContainer container, 
        ref List<PackageImportContainer> orderedContainers, 
        ref Dictionary<PackageImportContainer, bool> resolvedContainers, 
        ref List<PackageNameAndVersion> currentPackages)
    {
        bool anyChange;
        orderedContainers.Add(container);
        resolvedContainers[container] = true;

        // add dependency to current packages
        currentPackages.Add(Convert(container));
        anyChange = true;
        return anyChange;
    }

    /// <summary>
    /// True only when a package with that name, compared ignoring case, is installed at the
    /// required version or higher; the first match found is used. foundVersion is set whenever the
    /// package exists with a version, even a too-low one, which the batch check uses to report the
    /// actual version.
    /// </summary>
    internal static bool HasPackageWithRequiredVersion(List<InstalledPackage> installedPackages, string packageName, Version dependencyVersion, [NotNullWhen(true)] out Version? foundVersion)
    {
        foundVersion = null;

        if (string.IsNullOrWhiteSpace(packageName))
            return false;

        var installedPackage = installedPackages.Find(x => string.Equals(x.PackageName, packageName, StringComparison.OrdinalIgnoreCase));
        if (installedPackage is null)
            return false;

        var installedVersion = installedPackage.Version;
        if (installedVersion is null)
            return false;

        // Assigned before the comparison, so a too-low version is still handed back to the caller.
        foundVersion = installedVersion;

        // Either semantic version (equal or greater)
        return installedVersion >= dependencyVersion;
    }
    /// <summary>
    /// Same rule for the batch's own packages, whose versions are strings; an unparsable version
    /// counts as not found and leaves foundVersion null.
    /// </summary>
    internal static bool HasPackageWithRequiredVersion(List<PMdependencyEntry> installingPackages, string packageName, Version dependencyVersion, [NotNullWhen(true)] out Version? foundVersion)
    {
        foundVersion = null;

        if (string.IsNullOrWhiteSpace(packageName))
            return false;

        var installedPackage = installingPackages.Find(x => string.Equals(x.package, packageName, StringComparison.OrdinalIgnoreCase));
        if (installedPackage is null)
            return false;

        var installingVersionString = installedPackage.version;

        if (!Version.TryParse(installingVersionString, out var installingVersion))
            return false;

        if (installingVersion is null)
            return false;

        foundVersion = installingVersion;

        // Either semantic version (equal or greater)
        return installingVersion >= dependencyVersion;
    }

    /// <summary>
    /// Name lookup over the available set used by BringIntoCorrectOrder; it ignores case, takes the
    /// first match, and never matches a blank name.
    /// </summary>
    internal static bool TryGetInstalledPackageWithSameName(List<PackageNameAndVersion> resolvedPackages, string packageName, [NotNullWhen(true)] out PackageNameAndVersion? foundPackage)
    {
        foundPackage = null;
        if (string.IsNullOrWhiteSpace(packageName))
            return false;

        foundPackage = resolvedPackages.Find(x => string.Equals(x.Name, packageName, StringComparison.OrdinalIgnoreCase));
        return foundPackage != null;
    }
    /// <summary>
    /// Same lookup over installed packages, used by the installed-only and batch checks.
    /// </summary>
    internal static bool TryGetInstalledPackageWithSameName(List<InstalledPackage> installedPackages, string packageName, [NotNullWhen(true)] out InstalledPackage? installedPackage)
    {
        installedPackage = null;
        if (string.IsNullOrWhiteSpace(packageName))
            return false;

        installedPackage = installedPackages.Find(x => string.Equals(x.PackageName, packageName, StringComparison.OrdinalIgnoreCase));
        return installedPackage != null;
    }
    internal static bool TryGetInstallingPackageWithSameName(List<PMdependencyEntry> installingPackages, string packageName, [NotNullWhen(true)] out PMdependencyEntry? installingPackage)
    {
        installingPackage = null;
        if (string.IsNullOrWhiteSpace(packageName))
            return false;

        installingPackage = installingPackages.Find(x => string.Equals(x.package, packageName, StringComparison.OrdinalIgnoreCase));
        return installingPackage != null;
    }

    /// <summary>
    /// Lists installed packages whose recorded install info declares a dependency on
    /// searchPackage's name, skipping searchPackage itself by reference. Packages without install
    /// info or dependencies are skipped, and a blank search name yields an empty list. Dependency
    /// versions are not compared.
    /// </summary>
    public List<InstalledPackage> FindDependentPackages(List<InstalledPackage> packages, InstalledPackage searchPackage)
    {
        List<InstalledPackage> ret = new List<InstalledPackage>();

        var searchPackageName = searchPackage.PackageName;
        if (string.IsNullOrWhiteSpace(searchPackageName))
            return ret;

        foreach (var package in packages)
        {
            if (package == searchPackage)
                continue;

            var installInfo = package.InstallInfo;
            if (installInfo is null)
                continue;

            var dependencies = installInfo.dependencies;
            if (dependencies is null || dependencies.Count == 0)
                continue;

            // Uses the default ordinal, case-sensitive comparison, unlike the lookups in the
            // dependency checks, which ignore case.
            var matchingDependency = dependencies.FirstOrDefault(x => string.Equals(x.package, searchPackageName));
            if (matchingDependency is null)
                continue;

            // Package has a dependency where search package is correct
            ret.Add(package);
        }

        return ret;
    }

    /// <summary>
    /// Looks the package up by exact, case-sensitive name; a package that is not installed is never
    /// a downgrade. Version.Parse throws on a malformed version string rather than returning false.
    /// </summary>
    public bool IsPackageDowngrade(List<InstalledPackage> installedPackages, clsPaketBeschreibung packageInfo, IProgress<clsDateString> progress)
    {
        var foundPackage = installedPackages.Find(x => string.Equals(x.PackageName, packageInfo.PaketName));
        if (foundPackage is null)
            return false;

        var updatedVersion = Version.Parse(packageInfo.Version);
        return IsPackageDowngrade(foundPackage, updatedVersion, progress);
    }

    public bool IsPackageDowngrade(List<InstalledPackage> installedPackages, PackageImportContainer importContainer, IProgress<clsDateString> progress)
    {
        var foundPackage = installedPackages.Find(x => string.Equals(x.PackageName, importContainer.PackageName));
        if (foundPackage is null)
            return false;

        var updatedVersion = System.Version.Parse(importContainer.PackageVersion);
        return IsPackageDowngrade(foundPackage, updatedVersion, progress);
    }

    /// <summary>
    /// The comparison is strict, so reinstalling the same version is not a downgrade: installed 2.1
    /// against 2.0 reports a message and returns true, while 2.0 against 2.0 returns false.
    /// </summary>
    private static bool IsPackageDowngrade(InstalledPackage foundPackage, Version updatedVersion, IProgress<clsDateString> progress)
    {
        var installedVersion = foundPackage.Version;
        if (installedVersion > updatedVersion)
        {
            progress.Report($"Found installed package with version {installedVersion}. Current package with version {updatedVersion} is a downgrade", MessagePriority.Default);
            return true;
        }

        return false;
    }

    private PackageDependencyResult CheckForMissingDependencies(List<PackageNameAndVersion> resolvedPackages, List<PMdependencyEntry> dependencies, IProgress<clsDateString> progress)
    {
        if (dependencies.Count == 0)
            return ReturnValues.NoMissingDependencies.Default;

        List<MissingDependency> missingDependencies = new List<MissingDependency>();

        foreach (var dependency in dependencies)
        {
            var dependencyPackageName = dependency.package;

            if (!Version.TryParse(dependency.version, out var dependencyVersion) || dependencyVersion is null)
            {
                // Progress report 
                progress.Report("Could not parse version of package dependency, adding to missing packages", MessagePriority.Default);
                missingDependencies.Add(new MissingDependency(dependencyPackageName, null, null, $"Could not parse package version", MissingDependencyType.depPackage));
                continue;
            }

            // Runs before the name lookup so that the host entry is judged by the host version
            // rather than by a package of that name.
            if (TryCheckSpecialDependency(dependencyPackageName, dependencyVersion, missingDependencies))
            {
                // Host dependency resolved. Go to next dependency
                continue;
            }

            if (!TryGetInstalledPackageWithSameName(resolvedPackages, dependencyPackageName, out var matchingPackage) || matchingPackage is null)
            {
                // package not installed
                missingDependencies.Add(new MissingDependency(dependencyPackageName, dependencyVersion, null, $"Package not installed"));
                continue; // at least one missing issue found, no need to check for more
            }

            var version = matchingPackage.Version;
            // Equal versions pass: a requirement of 1.5 is met by 1.5, while 1.4 is recorded as
            // too low together with both versions.
            if (version < dependencyVersion)
            {
                // wrong version installed
                missingDependencies.Add(new MissingDependency(dependencyPackageName, dependencyVersion, version, $"Package version too low"));
                continue; // at least one missing issue found, no need to check for more
            }

        }

        return missingDependencies.Count == 0 ? ReturnValues.NoMissingDependencies.Default : missingDependencies;
    }

    /// <summary>
    /// Same walk as the resolved-set overload but against installed packages; the single-package
    /// public checks use it.
    /// </summary>
    private PackageDependencyResult CheckForMissingDependencies(List<InstalledPackage> installedPackages, List<PMdependencyEntry> dependencies, IProgress<clsDateString> progress)
    {
        if (dependencies.Count == 0)
            return ReturnValues.NoMissingDependencies.Default;

        List<MissingDependency> missingDependencies = new List<MissingDependency>();

        foreach(var dependency in dependencies)
        {
            var dependencyPackageName = dependency.package;

            if (!Version.TryParse(dependency.version, out var dependencyVersion) || dependencyVersion is null)
            {
                // Progress report 
                progress.Report("Could not parse version of package dependency, adding to missing packages", MessagePriority.Default);
                missingDependencies.Add(new MissingDependency(dependencyPackageName, null, null, $"Could not parse package version", MissingDependencyType.depPackage));
                continue;
            }

            if (TryCheckSpecialDependency(dependencyPackageName, dependencyVersion, missingDependencies))
            {
                // Host dependency resolved. Go to next dependency
                continue;
            }

            if (!TryGetInstalledPackageWithSameName(installedPackages, dependencyPackageName, out var matchingPackage) || matchingPackage is null)
            {
                // package not installed
                missingDependencies.Add(new MissingDependency(dependencyPackageName, dependencyVersion, null, $"Package not installed"));
                continue; // at least one missing issue found, no need to check for more
            }

            var version = matchingPackage.Version;
            if (version < dependencyVersion)
            {
                // wrong version installed
                missingDependencies.Add(new MissingDependency(dependencyPackageName, dependencyVersion, version, $"Package version too low"));
                continue; // at least one missing issue found, no need to check for more
            }
            
        }

        return missingDependencies.Count == 0 ? ReturnValues.NoMissingDependencies.Default : missingDependencies;
    }

    /// <summary>
    /// Batch variant: a dependency is met when an installed package or a package in the batch
    /// reaches the required version. Example: installed Lib 1.0, batch Lib 2.0, required 1.5; the
    /// installed check fails but the batch check passes, so nothing is recorded.
    /// </summary>
    private PackageDependencyResult CheckForMissingDependencies(List<InstalledPackage> installedPackages, List<PMdependencyEntry> installingPackages, List<PMdependencyEntry> dependencies, IProgress<clsDateString> progress)
    {
        if (dependencies.Count == 0)
            return ReturnValues.NoMissingDependencies.Default;

        List<MissingDependency> missingDependencies = new List<MissingDependency>();

        foreach (var dependency in dependencies)
        {
            var dependencyPackageName = dependency.package;

            if (!Version.TryParse(dependency.version, out var dependencyVersion) || dependencyVersion is null)
            {
                // Progress report 
                progress.Report("Could not parse version of package dependency, adding to missing packages", MessagePriority.Default);
                missingDependencies.Add(new MissingDependency(dependencyPackageName, null, null, $"Could not parse package version", MissingDependencyType.depPackage));
                continue;
            }

            if (TryCheckSpecialDependency(dependencyPackageName, dependencyVersion, missingDependencies))
            {
                // Host dependency resolved. Go to next dependency
                continue;
            }

            // Presence is checked first so that an absent package is reported as not installed,
            // apart from one that is present at too low a version.
            var pcknInstalled = TryGetInstalledPackageWithSameName(installedPackages, dependencyPackageName, out var matchingInstallPckn);
            var pcknInstalling = TryGetInstallingPackageWithSameName(installingPackages, dependencyPackageName, out var matchingInstallingPckn);

            if (!pcknInstalled && !pcknInstalling)
            {
                // package not installed
                missingDependencies.Add(new MissingDependency(dependencyPackageName, dependencyVersion, null, $"Package not installed"));
                continue; // at least one missing issue found, no need to check for more
            }

            var versionInstalled = HasPackageWithRequiredVersion(installedPackages, dependencyPackageName, dependencyVersion, out var foundInstalledVersion);
            var versionInstalling = HasPackageWithRequiredVersion(installingPackages, dependencyPackageName, dependencyVersion, out var foundInstallingVersion);

            if (!versionInstalled && !versionInstalling)
            {
                // wrong version installed
                var actualVersion = foundInstalledVersion ?? foundInstallingVersion;
                // The reported version prefers the installed one: with installed Lib 1.0 and batch
                // Lib 1.2 against a required 2.0, 1.0 is reported. If nothing is installed and the
                // batch version is unparsable, no actual version is given.
                missingDependencies.Add(new MissingDependency(dependencyPackageName, dependencyVersion, actualVersion, $"Package version too low"));
                continue; // at least one missing issue found, no need to check for more
            }

        }

        return missingDependencies.Count == 0 ? ReturnValues.NoMissingDependencies.Default : missingDependencies;
    }

    private bool TryCheckSpecialDependency(string packagename, Version version, List<MissingDependency> issueCollection)
    {
        if (string.IsNullOrWhiteSpace(packagename))
            return false;

        var hostName = "@Host";
        if (packagename.Equals(hostName, StringComparison.OrdinalIgnoreCase))
        {
            // host version
            var validHostVersion = IsHostVersionValid(version, out var currentHostVersion);
            if(!validHostVersion)
            {
                var missingDependency = new MissingDependency(hostName, version, currentHostVersion, $"Host version is too low for package", MissingDependencyType.hostPaket);
                issueCollection.Add(missingDependency);
            }

            // host is always resolved
            return true;
        }

        return false;
    }

    /// <summary>
    /// The requirement holds when the host version is at least the required one; a null host
    /// version counts as not met and is passed out as null into the missing entry. Example:
    /// requiring 3.1 on host 3.0 gives false, on host 3.1 gives true.
    /// </summary>
    private bool IsHostVersionValid(Version dependencyVersion, out Version? hostVersion)
    {
        hostVersion = _HostVersionService.GetHostVersion();
        if(hostVersion is null)
            return false;

        return dependencyVersion <= hostVersion;
    }
}
