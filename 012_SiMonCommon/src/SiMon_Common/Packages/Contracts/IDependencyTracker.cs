/*
 * Records which packages each package depends on, then writes them out as a file.
 */
namespace SiMon_Common.Packages.Contracts;

public interface IDependencyTracker
{
    void AddPackageDependency(string packageName, string dependsOn);
    void WriteDependencyFile();
}
