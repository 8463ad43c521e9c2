/*
 * Thin facade over the package loader that brackets each install or uninstall call with start and
 * finish markers on the supplied progress sink and passes the loader's boolean result straight
 * back. The path-based overloads and the preloaded-import overloads both end in the loader. The
 * preloaded overloads accept object and forward only PackageImportContainer instances.
 * GetPackagesForMacroTemplates reads the installed packages from the storage provider and inverts
 * them into a map from macro template name to the packages that install it.
 */
using CommunityToolkit.Mvvm.Messaging;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.Packages;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;

namespace RenreNo.WPF.Services;

public class PackageManagerService : IPackageManagerService
{
    private readonly IPackageLoader _PackageLoader;
    private readonly IPackageStorageProvider _StorageProvider;
    private readonly IMessenger _Messenger;

    public PackageManagerService(IPackageLoader packageLoader, IPackageStorageProvider storageProvider, IMessenger messenger)
    {
        _PackageLoader = packageLoader;
        _StorageProvider = storageProvider;
        _Messenger = messenger;
    }

    public async Task<bool> InstallPackage(string filePath, IProgress<clsDateString> progress)
    {
        // The literal markers are passed where a clsDateString is expected, so they depend on an
        // implicit conversion from string. The finish marker is reported only if the loader call
        // returns; an exception skips it.
        progress.Report("### Starting installation process ###");
        var result = await _PackageLoader.LoadPackage(filePath, progress);
        progress.Report("### Installation process finished ###");
        return result;
    }

    public async Task<bool> InstallPackage(object loadedImport, IProgress<clsDateString> progress)
    {
        // A non-container argument returns false before any progress is reported, so the caller
        // sees no markers at all.
        if (loadedImport is not PackageImportContainer container)
            return false;

        progress.Report("### Starting installation process ###");
        var result = await _PackageLoader.LoadPackage(container, progress);
        progress.Report("### Installation process finished ###");
        return result;
    }

    public async Task<bool> InstallPackages(IEnumerable<string> filePaths, IProgress<clsDateString> progress)
    {
        progress.Report("### Starting installation process for multiple packages ###");
        var result = await _PackageLoader.LoadPackages(filePaths, progress);
        progress.Report("### Installation process finished ###");
        return result;
    }

    public async Task<bool> InstallPackages(IEnumerable<object> loadedImports, IProgress<clsDateString> progress)
    {
        // OfType silently drops every element that is not a PackageImportContainer. If none
        // remain, the loader still receives an empty list and its result is returned.
        var importItems = loadedImports.OfType<PackageImportContainer>().ToList();
        progress.Report("### Starting installation process for multiple packages ###");
        var result = await _PackageLoader.LoadPackages(importItems, progress);
        progress.Report("### Installation process finished ###");
        return result;
    }

    public async Task<bool> UninstallPackage(InstalledPackage package, IProgress<clsDateString> progress)
    {
        progress.Report("### Starting uninstallation process ###");
        var result = await _PackageLoader.UnloadPackage(package, progress);
        progress.Report("### Uninstallation process finished ###");
        return result;
    }

    public async Task<MacroTemplatePackageResult> GetPackagesForMacroTemplates()
    {
        var result = new Dictionary<string, List<InstalledPackage>>();

        var installedPackagesResult = await _StorageProvider.GetInstalledPackages();
        // On failure the error branch is returned as is, converted into the result type, and no
        // partial map is built.
        if (!installedPackagesResult.TryPickT0(out var installedPackages, out var error))
            return error;

        foreach (var installedPackage in installedPackages)
        {
            var installedTemplates = installedPackage.InstallInfo?.MacroTemplates;
            if (installedTemplates == null)
                continue;

            // A package is added once per template name it lists: if packages A and B both install
            // template T, result[T] holds [A, B]. A name repeated within one package's list adds
            // that package twice.
            foreach (var templateName in installedTemplates.Select(x => x.sname))
            {
                if (!result.TryGetValue(templateName, out var packageList))
                {
                    packageList = new List<InstalledPackage>();
                    result[templateName] = packageList;
                }

                packageList.Add(installedPackage);
            }
        }

        return result;
    }
}
