/*
 * Collects .simonpackage files under a root directory, searching subfolders unless recursive is
 * false, and pairs each file with the name information parsed from it. A blank or missing root
 * yields an empty list, and files whose names fail to parse are left out.
 */
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.Utility;

public static class PackageFileFinder
{
    public static List<PackageFileAndNameInfo> Find(string rootPath, bool recursive = true)
    {
        List<PackageFileAndNameInfo> packageFiles = new();

        if (string.IsNullOrWhiteSpace(rootPath))
            return packageFiles;

        DirectoryInfo rootDirectory = new(rootPath);

        if (!rootDirectory.Exists)
            return packageFiles;

        FileInfo[] files = rootDirectory.GetFiles("*.simonpackage", recursive ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);

        foreach (var file in files)
        {
            if (!PackageNameInfo.TryParsePackageName(file, out var nameInfo))
            {
                continue;
            }

            packageFiles.Add(new PackageFileAndNameInfo(file, nameInfo));
        }

        return packageFiles;
    }
}
