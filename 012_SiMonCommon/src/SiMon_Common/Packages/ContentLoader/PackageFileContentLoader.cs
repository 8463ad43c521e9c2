/*
 * Opens a package file and fills an import container. The archiver extracts the package to a
 * temporary directory, the package info file is read from there, and then every loader from the
 * factory adds its content type to one shared container. LoadContent chains ExtractAndLoadInfo and
 * LoadContentFromExtraction. Callers can also run the two steps separately, for example to inspect
 * the package info before loading content.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.Utility;
using SiMon_Common.ReturnValues;
using SiMon_Common.Utility;

namespace SiMon_Common.Packages.ContentLoader;

public class PackageFileContentLoader : IPackageFileContentLoader
{
    private readonly IPackageContentLoaderFactory _ContentLoaderFactory;
    private readonly IPackageFileArchiver _PackageFileArchiver;
    
    public PackageFileContentLoader(IPackageContentLoaderFactory contentLoaderFactory, IPackageFileArchiver packageFileArchiver)
    {
        _ContentLoaderFactory = contentLoaderFactory;
        _PackageFileArchiver = packageFileArchiver;
    }
    
    public async Task<PackageContentLoaderResult> LoadContent(string packageFilePath, IProgress<clsDateString>? progress = null)
    {
        // Without a caller-supplied progress, messages go to a TracingProgress, so loaders always
        // have a target to report to.
        progress ??= new TracingProgress();
        var extractionResult = await ExtractAndLoadInfo(packageFilePath);
        // An extraction or info-read failure is returned as is, and no loader runs.
        if (!extractionResult.TryPickT0(out var extraction, out var error))
            return error;
        
        var result = await LoadContentFromExtraction(extraction, progress);
        return result;
    }

    public async Task<PackageExtractionResult> ExtractAndLoadInfo(string packageFilePath)
    {
        var result = _PackageFileArchiver.ExtractPackageToTempDirectory(packageFilePath);
        if (!result.TryPickT0(out var extracted, out var error))
            return error;
        
        var extractedLocation = extracted.Location;
        var extractedDirectory = new DirectoryInfo(extractedLocation);
        // The info file is read from the extracted location, not from the original package path.
        if (!PackageInfoFileReader.TryReadPackageInfo(extractedLocation, out var packageInfo))
            return "Failed to read package info file".AsError();

        return new PackageExtraction(extractedDirectory, packageInfo);
    }
    
     public async Task<PackageContentLoaderResult> LoadContentFromExtraction(PackageExtraction extraction, IProgress<clsDateString>? progress = null)
    {
        progress ??= new TracingProgress();
        var (extractedLocation, packageInfo) = extraction;
        // One container is shared by all loaders; each loader adds only its own content type's
        // list.
        var importContainer = new PackageImportContainer(packageInfo);
        var loadSettings = new ContentLoaderSettings()
        {
            PackageInfo = packageInfo,
            LoadingLocation = extractedLocation.FullName,
            Progress = progress
        };
        
        var loaders = _ContentLoaderFactory.Get();
        // Loaders run one after another in the factory's order. An exception thrown by any loader
        // ends the loop and propagates to the caller.
        foreach (var loader in loaders)
        {
            await loader.LoadAndAddContent(importContainer, loadSettings);
        }

        // This method has no error branch of its own; it always yields the container, which may
        // hold partially loaded content.
        return importContainer;
    }
}
