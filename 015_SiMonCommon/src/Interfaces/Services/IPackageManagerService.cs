using SiMon_Classes;
using SiMon_Common.Models;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Installs and uninstalls packages and tells which installed packages supply which macro templates.
/// </summary>
public interface IPackageManagerService
{
    Task<bool> InstallPackage(string filePath, IProgress<clsDateString> progress);

    /// <summary>
    /// loadedImport is a package already read from its file.
    /// </summary>
    Task<bool> InstallPackage(object loadedImport, IProgress<clsDateString> progress);

    Task<bool> InstallPackages(IEnumerable<string> filePaths, IProgress<clsDateString> progress);

    Task<bool> InstallPackages(IEnumerable<object> loadedImports, IProgress<clsDateString> progress);

    Task<bool> UninstallPackage(InstalledPackage package, IProgress<clsDateString> progress);

    Task<MacroTemplatePackageResult> GetPackagesForMacroTemplates();
}
