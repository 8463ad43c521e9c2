/*
 * Deserialized settings: source directory, recursive search flag, and package entries resolved in
 * list order.
 */
using System.Text.Json.Serialization;

namespace SiMon_Common.Packages.MultiplePackages;
public class LoadMultiplePackagesSettings
{
    public string PackageSource { get; set; } = string.Empty;

    public bool SearchRecursive { get; set; } = true;

    public List<LoadPackageSettings> Packages { get; set; } = new List<LoadPackageSettings>();
}
