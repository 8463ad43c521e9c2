/*
 * Reads a package's declared dependencies from a dependencies.txt file in its directory, with one
 * semicolon-separated package and version pair per line. It returns false only when the file is
 * missing; an existing file with no usable lines returns true with an empty list.
 */
using SiMon_Classes;

using System.IO;

namespace SiMon_Common.Packages.Utility;

public static class PackageDependenciesReader
{
    public static bool TryReadFromPackageDirectory(DirectoryInfo packageDirectory, out List<PMdependencyEntry> dependencies)
    {
        dependencies = new List<PMdependencyEntry>();

        var dependencyFile = Path.Combine(packageDirectory.FullName, "dependencies.txt");

        if (!File.Exists(dependencyFile))
            return false;

        var lines = File.ReadAllLines(dependencyFile);

        foreach (var line in lines)
        {
            PMdependencyEntry entry = new();

            // "Core;1.2.0" gives package Core and version 1.2.0. Fields are not trimmed, parts
            // after the second are ignored, and a line without a semicolon is skipped.
            var parts = line.Split(";");

            if (parts.Length <= 1)
                continue;

            entry.package = parts[0];
            entry.version = parts[1];

            dependencies.Add(entry);
        }

        return true;
    }
}
