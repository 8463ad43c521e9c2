using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;

using SiMon_Classes;

namespace SiMon_Common.Packages.ContentLoader;
/// <typeparam name="TSimonType">Type of the SiMon object to be created from the file (filters, macros, ...)</typeparam>
public abstract class AbstractPackageFileContentLoader<TEntry, TSimonType> : IPackageContentLoader<TEntry, TSimonType>, IPackageContentLoader
    where TEntry : PMEntryBase
{
    public abstract PackageContentType ContentType { get; }

    protected FileContentLoaderServiceManager ServiceManager { get; }

    protected AbstractPackageFileContentLoader(FileContentLoaderServiceManager serviceManager)
    {
        ServiceManager = serviceManager;
    }

    /// <summary>
    /// Finds the files first and only then builds the items, so entries without a matching file
    /// never reach CreateSimonItems.
    /// </summary>
    public async Task<List<LoadingResult<TEntry, TSimonType>>> LoadContent(ContentLoaderSettings settings)
    {
        IEnumerable<EntryAndFile> filesForContentType = GetEntriesAndFiles(settings);
        return await CreateSimonItems(filesForContentType, settings);
    }

    protected IEnumerable<EntryAndFile> GetEntriesAndFiles(ContentLoaderSettings settings)
    {
        // Files are looked up in the content type's export directory under the loading location.
        var exportInfo = ExportInformationItems.ForContentType(ContentType);
        var dirP = Path.Combine(settings.LoadingLocation, exportInfo.DirectoryName);
        DirectoryInfo directoryInfo = new DirectoryInfo(dirP);
        // A missing content directory means the package has nothing of this type, not that loading
        // failed.
        if (!directoryInfo.Exists)
            return [];

        FileInfo[] files = directoryInfo.GetFiles();

        // The query is deferred and reads the package entries when it is enumerated, but the file
        // list was already captured above.
        return ContentType.GetContent<TEntry>(settings.PackageInfo)
            .Select(entry => (entry, file: TryFindFile(files, entry.sname)))
            .Where(x => x.file is not null)
            .Select(x => new EntryAndFile(x.entry, x.file!));
    }

    /// <summary>
    /// Matches the file name to the entry's sname without regard to case and takes the first match
    /// when several exist.
    /// </summary>
    private static FileInfo? TryFindFile(FileInfo[] files, string name) => files.FirstOrDefault(file => file.Name.EqualsInvariant(name));

    /// <summary>
    /// This is similar to a Tuple but less faffy
    /// </summary>
    /// <param name="Entry">Content meta information. Either filter or text container.</param>
    /// <param name="File">The physical file containing actual text. Either the filter .js code or the container content</param>
    protected record EntryAndFile(TEntry Entry, FileInfo File);

    public abstract Task LoadAndAddContent(PackageImportContainer container, ContentLoaderSettings settings);

    protected abstract Task<List<LoadingResult<TEntry, TSimonType>>> CreateSimonItems(
        IEnumerable<EntryAndFile> entriesAndFiles, ContentLoaderSettings settings);
}
