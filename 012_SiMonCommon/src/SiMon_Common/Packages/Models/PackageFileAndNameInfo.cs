/*
 * Ties a package file on disk to its parsed name and version, and optionally to a loaded package
 * description. The name and version are read through NameInfo rather than stored separately. Both
 * classes can be deconstructed, into two or three parts. Text filtering checks the full path, the
 * package name and the version string.
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.Models;

public class PackageFileAndNameInfo(FileInfo filePath, PackageNameInfo nameInfo)
{
    public void Deconstruct(out FileInfo file, out PackageNameInfo nameInfo)
    {
        file = File;
        nameInfo = NameInfo;
    }

    public FileInfo File { get; } = filePath;
    public PackageNameInfo NameInfo { get; } = nameInfo;
    public string PackageName => NameInfo.PackageName;
    public Version PackageVersion => NameInfo.Version;

    /// <summary>
    /// Returns true if the text filter matches the current info.
    /// </summary>
    /// <param name="textFilter">The text filter.</param>    
    public virtual bool FilterApplies(string textFilter)
    {
        // The checks run in order, path first, then name, then version, and the first match
        // returns true. For example, a filter of "1.2" matches the version 1.2.0 even when the
        // path and name do not contain it.
        if (File.FullName.ContainsInvariant(textFilter)) return true;
        if (PackageName.ContainsInvariant(textFilter)) return true;
        if (PackageVersion.ToString().ContainsInvariant(textFilter)) return true;

        return false;
    }
}

public class PackageFileAndFullInfo : PackageFileAndNameInfo
{
    /// <summary>
    /// Copies the file and name info from an existing instance, and the description may be null.
    /// </summary>
    public PackageFileAndFullInfo(PackageFileAndNameInfo fileAndNameInfo, clsPaketBeschreibung? packageInfo) : base(fileAndNameInfo.File, fileAndNameInfo.NameInfo)
    {
        PackageInfo = packageInfo;
    }

    public PackageFileAndFullInfo(FileInfo filePath, PackageNameInfo nameInfo, clsPaketBeschreibung? packageInfo) : base(filePath, nameInfo)
    {
        PackageInfo = packageInfo;
    }

    public void Deconstruct(out FileInfo file, out PackageNameInfo nameInfo, out clsPaketBeschreibung? packageInfo)
    {
        file = File;
        nameInfo = NameInfo;
        packageInfo = PackageInfo;
    }

    public clsPaketBeschreibung? PackageInfo { get; }

    /// <summary>
    /// Gives the same answer as the base check. PackageInfo is not looked at when filtering.
    /// </summary>
    public override bool FilterApplies(string textFilter)
    {
        if (!base.FilterApplies(textFilter))
            return false;

        return true;
    }
}
