/*
 * Resolves settings into a lookup of package files with their full information.
 */
namespace SiMon_Common.Packages.Contracts;

public interface IPackageDependencyResolver
{
    Models.PackageFileLookUp<Models.PackageFileAndFullInfo> Resolve(MultiplePackages.DependencyResolverSettings settings);
}
