/*
 * Searches upward from a directory for the first one that holds solution files. It checks the
 * given directory first and returns null once it passes the file system root without a match.
 */
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Extensions;
using System.IO;

namespace SiMon_Common.Packages.ContentLocators;

public class SimonRootEvaluator : ISimonRootEvaluator
{
    public DirectoryInfo FindSimonRootDirectory(DirectoryInfo currentDirectory)
    {
        if (currentDirectory.HasSolutionFiles())
            return currentDirectory;

        if (currentDirectory.Parent == null)
            return null;

        return FindSimonRootDirectory(currentDirectory.Parent);
    }
}
