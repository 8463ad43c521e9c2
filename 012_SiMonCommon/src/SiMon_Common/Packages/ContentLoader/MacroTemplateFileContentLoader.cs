/*
 * Turns macro template entries of a package into macro template objects by reading each entry's
 * file as text, then appends them to the import container's macro template list. LoadAndAddContent
 * takes its results from the inherited LoadContent. CreateSimonItems loads the entries one by one
 * and keeps only those that succeed.
 */
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.ContentLoader;

public class MacroTemplateFileContentLoader(FileContentLoaderServiceManager serviceManager)
    : AbstractPackageFileContentLoader<PMmacroTemplateEntry, clsMacroVorlage>(serviceManager)
{
    public override PackageContentType ContentType { get; } = PackageContentType.MacroTemplate;
    
    public override async Task LoadAndAddContent(PackageImportContainer container, ContentLoaderSettings settings)
    {
        var loadedContent = await LoadContent(settings);
        var contentCollection = container.MacroTemplates;
        
        contentCollection.AddRange(loadedContent);
    }

    protected override async Task<List<LoadingResult<PMmacroTemplateEntry, clsMacroVorlage>>> CreateSimonItems(
        IEnumerable<EntryAndFile> entriesAndFiles, ContentLoaderSettings settings)
    {
        var results = new List<LoadingResult<PMmacroTemplateEntry, clsMacroVorlage>>();
        
        foreach (var entryAndFile in entriesAndFiles)
        {
            // Each entry is awaited before the next starts, so files are read one at a time in the
            // given order.
            var loadingResult = await LoadEntry(entryAndFile, settings);
            // Errors are discarded here, so a failed entry is simply missing from the returned
            // list. Of the failures, only the empty-file case was reported to progress.
            loadingResult.Switch(results.Add,
                _ => { });
        }

        return results;
    }

    private async Task<OneOf<LoadingResult<PMmacroTemplateEntry, clsMacroVorlage>, Error<ErrorData>>> LoadEntry(EntryAndFile entryAndFile, ContentLoaderSettings settings)
    {
        var (item, file) = entryAndFile;
        var itemName = item.sname;
        var filePath = file.FullName;
        // A missing file yields an error without any progress message.
        if (!file.Exists)
            return "File does not exist".AsError();
        
        // Read failures such as access errors are not caught here; they propagate and end the
        // whole load.
        var fileContent = await File.ReadAllTextAsync(filePath);
        if (string.IsNullOrWhiteSpace(fileContent))
        {
            var message = $"Macro template code for macro template {itemName} was empty";
            settings.Progress.Report(message, MessagePriority.Error);
            return message.AsError();
        }

        // The template keeps the entry's name and the raw file text unchanged.
        var macro = new clsMacroVorlage
        {
            sName = itemName,
            MacroText = fileContent
        };
        return new LoadingResult<PMmacroTemplateEntry, clsMacroVorlage>(item, macro);
    }
}
