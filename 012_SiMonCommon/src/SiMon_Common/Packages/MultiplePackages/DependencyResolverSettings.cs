/*
 * Input for PackageDependencyResolver: the root package, the candidate packages copied into a list
 * at construction, the ordering Method for choosing among candidates, and whether results are
 * keyed by path.
 */
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.MultiplePackages;
public class DependencyResolverSettings
{
    public List<PackageFileAndFullInfo> AvailablePackages { get; } = new();
    public DependencyResolverSettings(PackageFileAndFullInfo selectedPackage, IEnumerable<PackageFileAndFullInfo> availablePackages)
    {
        AvailablePackages.AddRange(availablePackages);
        SelectedPackage = selectedPackage;
    }
    public PackageFileAndFullInfo SelectedPackage { get; }

    public ResolveDependencyMethod Method { get; set; }

    public bool ReturnPackagePathInsteadOfPackageName { get; set; }
}
