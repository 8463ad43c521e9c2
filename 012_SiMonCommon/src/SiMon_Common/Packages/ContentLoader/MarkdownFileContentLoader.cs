/*
 * Turns markdown entries of a package into markdown items by reading each entry's file as text,
 * then appends them to the import container's markdown list. LoadAndAddContent takes its results
 * from the inherited LoadContent. CreateSimonItems loads the entries in sequence and keeps only
 * the successful ones.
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

public class MarkdownFileContentLoader(FileContentLoaderServiceManager serviceManager)
    : AbstractPackageFileContentLoader<PMMarkdownEntry, MarkdownEntry>(serviceManager)
{
    public override PackageContentType ContentType { get; } = PackageContentType.MarkdownFile;
    
    public override async Task LoadAndAddContent(PackageImportContainer container, ContentLoaderSettings settings)
    {
        var loadedContent = await LoadContent(settings);
        var contentCollection = container.MarkdownFiles;
        
        contentCollection.AddRange(loadedContent);
    }

    protected override async Task<List<LoadingResult<PMMarkdownEntry, MarkdownEntry>>> CreateSimonItems(
        IEnumerable<EntryAndFile> entriesAndFiles, ContentLoaderSettings settings)
    {
        var results = new List<LoadingResult<PMMarkdownEntry, MarkdownEntry>>();
        
        foreach (var entryAndFile in entriesAndFiles)
        {
            // Entries are processed strictly one after another, so the output keeps the input
            // order minus any failures.
            var loadingResult = await LoadEntry(entryAndFile, settings);
            // Error results are dropped silently here. Only the empty-content case has already
            // been reported to progress.
            loadingResult.Switch(results.Add,
                _ => { });
        }

        return results;
    }

    private async Task<OneOf<LoadingResult<PMMarkdownEntry, MarkdownEntry>, Error<ErrorData>>> LoadEntry(EntryAndFile entryAndFile, ContentLoaderSettings settings)
    {
        var (item, file) = entryAndFile;
        var itemName = item.sname;
        var filePath = file.FullName;
        // A missing file fails without a progress message, unlike the empty-content case below.
        if (!file.Exists)
            return "File does not exist".AsError();
        
        // Exceptions from reading the file are not caught and abort the whole load.
        var fileContent = await File.ReadAllTextAsync(filePath);
        // Whitespace-only files count as empty too, so a file holding just line breaks is
        // rejected.
        if (string.IsNullOrWhiteSpace(fileContent))
        {
            var message = $"Content for markdown item {itemName} was empty";
            settings.Progress.Report(message, MessagePriority.Error);
            return message.AsError();
        }

        var entry = new MarkdownEntry
        {
            FileName = itemName,
            Content = fileContent,
            IsVisibleToUser = !itemName.StartsWith('_')
        };
        return new LoadingResult<PMMarkdownEntry, MarkdownEntry>(item, entry);
    }
}
