/*
 * Collects the transitive dependencies of a selected package from a set of available packages. It
 * walks each package's dependency list depth-first and picks one candidate per dependency name. A
 * name resolved once stays fixed, so cycles and repeated dependencies end the walk. The result is
 * keyed by package name, or re-keyed by package path on request.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.MultiplePackages;
public class PackageDependencyResolver : IPackageDependencyResolver
{
    private readonly IExtendedLogger _Logger;

    public PackageDependencyResolver(IExtendedLogger logger)
    {
        _Logger = logger;
    }
    public PackageFileLookUp<PackageFileAndFullInfo> Resolve(DependencyResolverSettings settings)
    {
        // Seeding the result with the selected package keeps it in the output and skips any
        // dependency that names it.
        PackageFileLookUp<PackageFileAndFullInfo> resolvedPackageDependencies = new(settings.SelectedPackage, PackageLookupKeyType.PackageName);
        PackageFileLookUp<PackageFileAndFullInfo> lookup = new(settings.AvailablePackages, PackageLookupKeyType.PackageName);

        var selectedPackage = settings.SelectedPackage;
        ResolveDependencies(selectedPackage, resolvedPackageDependencies, lookup, settings);

        return settings.ReturnPackagePathInsteadOfPackageName ? CreatePackagePathLookup(resolvedPackageDependencies) : resolvedPackageDependencies;
    }

    private static PackageFileLookUp<PackageFileAndFullInfo> CreatePackagePathLookup(PackageFileLookUp<PackageFileAndFullInfo> lookup)
    {
        PackageFileLookUp<PackageFileAndFullInfo> result = new(PackageLookupKeyType.PackagePath);
        // Every entry of the name-keyed result is added to a new lookup keyed by PackagePath.
        foreach ((_, var availableMatchingPackages) in lookup) result.Add(availableMatchingPackages);
        return result;
    }

    private static void ResolveDependencies(PackageFileAndFullInfo package, PackageFileLookUp<PackageFileAndFullInfo> foundDependencies, PackageFileLookUp<PackageFileAndFullInfo> lookup, DependencyResolverSettings settings)
    {
        var dependencies = package.PackageInfo.dependencies;
        foreach (var dependency in dependencies)
        {
            string? dependencyPackageName = dependency.package;
            // "@host" dependencies are never resolved from the available packages.
            if (dependencyPackageName.EqualsInvariant("@host")) continue;

            string? dependencyVersion = dependency.version;
            if (string.IsNullOrWhiteSpace(dependencyPackageName)) continue;
            if (string.IsNullOrWhiteSpace(dependencyVersion)) continue;
            // Dependencies with a blank name, a blank version or an unparsable version are skipped
            // silently, as are names without candidates.
            if (!System.Version.TryParse(dependencyVersion, out var requiredVersion)) continue;

            // The first resolution of a name wins. For example, A depends on B and B depends on A:
            // the walk back to A stops here.
            if (foundDependencies.TryGetValue(dependencyPackageName, out var _)) continue;
            if (!lookup.TryGetValue(dependencyPackageName, out var availableMatchingPackages) || availableMatchingPackages.Count == 0) continue;
            var resolvedDependency = ResolveDependency(requiredVersion, availableMatchingPackages, settings);
            if (resolvedDependency == null) continue;
            foundDependencies.Add(resolvedDependency);

            // Recursion happens only after the dependency is recorded, which keeps a cycle from
            // recursing forever.
            ResolveDependencies(resolvedDependency, foundDependencies, lookup, settings);
        }
    }

    /// <summary>
    /// The required version acts as a minimum. For candidates 1.0, 1.3 and 2.0 with required 1.2,
    /// the filter leaves 1.3 and 2.0. HighestVersionFirst then picks 2.0, and a Method without
    /// flags keeps list order and picks 1.3. Ordering is relative to the selected root package, not
    /// to the package that declares the dependency.
    /// </summary>
    private static PackageFileAndFullInfo? ResolveDependency(System.Version requiredVersion, List<PackageFileAndFullInfo> dependencies, DependencyResolverSettings settings)
    {
        if (dependencies.Count == 0) return null;
        if (dependencies.Count == 1) return HasRequiredVersion(dependencies[0], requiredVersion) ? dependencies[0] : null;

        // AsQueryable wraps the in-memory sequence, so the ordering expressions, including the
        // HaveSameLocation call, run locally.
        var givenPackages = dependencies.Where(x => HasRequiredVersion(x, requiredVersion)).AsQueryable();
        var referencePackage = settings.SelectedPackage;
        var resolveMethod = settings.Method;
        var ordered = PackageFileOrderer.Order(givenPackages, referencePackage, resolveMethod);

        return ordered.FirstOrDefault();
    }

    private static bool HasRequiredVersion(PackageFileAndFullInfo package, System.Version requiredVersion)
    {
        return package.PackageVersion >= requiredVersion;
    }
}
