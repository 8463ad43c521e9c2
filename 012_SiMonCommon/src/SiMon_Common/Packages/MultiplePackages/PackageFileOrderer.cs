/*
 * Orders candidate packages according to ResolveDependencyMethod flags. PreferSameLocation puts
 * packages whose directory matches the reference package first. HighestVersionFirst sorts by
 * descending version, as the primary key or as the tiebreaker after location. With neither flag
 * set, the source order is returned unchanged.
 */
using System.Linq.Expressions;
using SiMon_Classes;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.MultiplePackages;

public static class PackageFileOrderer
{
    public static IEnumerable<PackageFileAndFullInfo> Order(IQueryable<PackageFileAndFullInfo> sourceItems, PackageFileAndFullInfo referenceItem, ResolveDependencyMethod resolveMethod)
    {
        IOrderedQueryable<PackageFileAndFullInfo>? result = null;

        // In a descending sort of bools, true comes before false, so same-directory packages lead.
        if (resolveMethod.HasFlag(ResolveDependencyMethod.PreferSameLocation)) result = sourceItems.OrderByDescending(x => HaveSameLocation(x, referenceItem));

        if (resolveMethod.HasFlag(ResolveDependencyMethod.HighestVersionFirst)) result = result == null ? sourceItems.OrderByDescending(x => x.PackageVersion) : result.ThenByDescending(x => x.PackageVersion);

        return result ?? sourceItems;
    }

    private static bool HaveSameLocation(this PackageFileAndNameInfo p1, PackageFileAndNameInfo p2)
    {
        // Only the containing directories of the full file paths are compared, not the file names.
        var p1Dir = Path.GetDirectoryName(p1.File.FullName);
        var p2Dir = Path.GetDirectoryName(p2.File.FullName);
        return p1Dir.EqualsInvariant(p2Dir);
    }
}
