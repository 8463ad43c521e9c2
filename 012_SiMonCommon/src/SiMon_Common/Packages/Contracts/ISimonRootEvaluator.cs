/*
 * Declares one lookup that maps a starting directory to a root directory.
 */
using System.IO;

namespace SiMon_Common.Packages.Contracts;

public interface ISimonRootEvaluator
{
    DirectoryInfo FindSimonRootDirectory(DirectoryInfo currentDirectory);
}
