/*
 * Builds SiMon items from package entries by reading the file paired with each entry, one after
 * another, and appends the results to the matching list of the import container. The abstract text
 * loader holds the shared loop. Each concrete text loader supplies only its content type, how an
 * item is built from name and text, and which container list it fills. The image loader reads
 * bytes instead of text and keeps every entry it is given, including empty files.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.ContentLoader;

/// <summary>
/// Loads one text item per package entry from the entry's file; empty files are reported and left out.
/// </summary>
public abstract class AbstractTextFileContentLoader<TEntry, TSimonType>(FileContentLoaderServiceManager serviceManager)
    : AbstractPackageFileContentLoader<TEntry, TSimonType>(serviceManager)
    where TEntry : PMEntryBase
{
    /// <summary>
    /// Receives the entry's sname and the full file text. It is only called for text that is not
    /// blank.
    /// </summary>
    protected abstract TSimonType CreateItem(string name, string content);

    /// <summary>
    /// The container list the loaded results are appended to. Existing entries in it are kept.
    /// </summary>
    protected abstract List<LoadingResult<TEntry, TSimonType>> GetCollection(PackageImportContainer container);

    /// <summary>
    /// Results are appended only after the whole LoadContent call has finished, never one at a
    /// time.
    /// </summary>
    public override async Task LoadAndAddContent(PackageImportContainer container, ContentLoaderSettings settings)
        => GetCollection(container).AddRange(await LoadContent(settings));

    protected override async Task<List<LoadingResult<TEntry, TSimonType>>> CreateSimonItems(
        IEnumerable<EntryAndFile> entriesAndFiles, ContentLoaderSettings settings)
    {
        var results = new List<LoadingResult<TEntry, TSimonType>>();
        foreach (var (item, file) in entriesAndFiles)
        {
            // The file is read whole, without the Exists check that the schema loader makes before
            // reading.
            var content = await File.ReadAllTextAsync(file.FullName);
            if (string.IsNullOrWhiteSpace(content))
            {
                settings.Progress.Report($"Content for {ContentType} item {item.sname} was empty", MessagePriority.Error);
                // A blank file produces an error report and no result, so the remaining entries
                // still load.
                continue;
            }
            results.Add(new LoadingResult<TEntry, TSimonType>(item, CreateItem(item.sname, content)));
        }
        return results;
    }
}

/// <summary>
/// Text loader for macros: the file text becomes MacroText and the entry name becomes sName.
/// </summary>
public class MacroFileContentLoader(FileContentLoaderServiceManager serviceManager)
    : AbstractTextFileContentLoader<PMmacroEntry, clsMacro>(serviceManager)
{
    public override PackageContentType ContentType { get; } = PackageContentType.Macro;
    protected override clsMacro CreateItem(string name, string content) => new() { sName = name, MacroText = content };
    protected override List<LoadingResult<PMmacroEntry, clsMacro>> GetCollection(PackageImportContainer container) => container.Macros;
}

/// <summary>
/// Text loader for common macro code: the file text becomes Code and the entry name becomes Name.
/// </summary>
public class CommonMacroCodeFileContentLoader(FileContentLoaderServiceManager serviceManager)
    : AbstractTextFileContentLoader<PMallgMacroCodeEntry, clsCommonMacroCode>(serviceManager)
{
    public override PackageContentType ContentType { get; } = PackageContentType.CommonMacroCode;
    protected override clsCommonMacroCode CreateItem(string name, string content) => new() { Name = name, Code = content };
    protected override List<LoadingResult<PMallgMacroCodeEntry, clsCommonMacroCode>> GetCollection(PackageImportContainer container) => container.CommonMacroCode;
}

/// <summary>
/// Images are copied into packages unchanged; the entry name is the file name with its extension.
/// </summary>
public class ImageFileContentLoader(FileContentLoaderServiceManager serviceManager)
    : AbstractPackageFileContentLoader<PMimageEntry, clsBilder>(serviceManager)
{
    public override PackageContentType ContentType { get; } = PackageContentType.Image;

    public override async Task LoadAndAddContent(PackageImportContainer container, ContentLoaderSettings settings)
        => container.Images.AddRange(await LoadContent(settings));

    protected override async Task<List<LoadingResult<PMimageEntry, clsBilder>>> CreateSimonItems(
        IEnumerable<EntryAndFile> entriesAndFiles, ContentLoaderSettings settings)
    {
        var results = new List<LoadingResult<PMimageEntry, clsBilder>>();
        // Every entry gets a result, whatever the size of its file. Orgname takes the entry's
        // sname, and the raw bytes are stored as read.
        foreach (var (item, file) in entriesAndFiles)
            results.Add(new(item, new clsBilder { Orgname = item.sname, Binary = await File.ReadAllBytesAsync(file.FullName) }));
        return results;
    }
}
