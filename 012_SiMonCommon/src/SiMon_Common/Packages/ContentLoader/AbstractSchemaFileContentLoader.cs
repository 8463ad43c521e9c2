/*
 * Reads each entry's XAML file in turn, puts a header of comment lines built from the entry's tags
 * and description in front of the file text, and wraps the result in a schema carrying the entry's
 * name. Entries whose file is missing or blank become errors that CreateSimonItems throws away, so
 * the returned list holds only the loaded entries and can be shorter than the input.
 */
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.ContentLoader;

/// <summary>
/// Loads XAML schema and resource files into schemas, one per package entry, keyed by the entry's
/// name. The tags and description the export took out of the file go back in as comment lines.
/// </summary>
public abstract class AbstractSchemaFileContentLoader<TEntry>(FileContentLoaderServiceManager serviceManager)
    : AbstractPackageFileContentLoader<TEntry, clsSchemaXAML>(serviceManager)
    where TEntry : PMSchemaBase
{
    protected override async Task<List<LoadingResult<TEntry, clsSchemaXAML>>> CreateSimonItems(
        IEnumerable<EntryAndFile> entriesAndFiles, ContentLoaderSettings settings)
    {
        var results = new List<LoadingResult<TEntry, clsSchemaXAML>>();

        foreach (var entryAndFile in entriesAndFiles)
        {
            var loadingResult = await LoadEntry(entryAndFile, settings);
            // Switch adds a success to the list and ignores an error. A blank file has already
            // been reported to progress, but a missing file is dropped without any report.
            loadingResult.Switch(results.Add,
                _ => { });
        }

        return results;
    }

    /// <summary>
    /// Hook for subclasses to rewrite the tags before they are written into the header. The default
    /// passes them through unchanged.
    /// </summary>
    protected virtual IEnumerable<string> UpdateTags(IEnumerable<string> tags) => tags;

    private async Task<OneOf<LoadingResult<TEntry, clsSchemaXAML>, Error<ErrorData>>> LoadEntry(EntryAndFile entryAndFile, ContentLoaderSettings settings)
    {
        var (item, file) = entryAndFile;
        if (!file.Exists)
            return "File does not exist".AsError();

        var fileContent = await File.ReadAllTextAsync(file.FullName);
        if (string.IsNullOrWhiteSpace(fileContent))
        {
            var message = $"Xaml content for {item.sname} was empty";
            settings.Progress.Report(message, MessagePriority.Error);
            return message.AsError();
        }

        // The tag line comes first and the description line second, each ending in a newline. No
        // line is written for an empty tag list or a blank description, so the header can be
        // empty.
        var tags = UpdateTags(item.tags).ToList();
        var header = "";
        if (tags.Count > 0)
            header += string.Format(PackageFileMetaInformation.Xml.TagFormat, string.Join(";", tags)) + Environment.NewLine;
        if (!string.IsNullOrWhiteSpace(item.description))
            header += string.Format(PackageFileMetaInformation.Xml.DescriptionFormat, item.description) + Environment.NewLine;

        // The file text itself is left unchanged. For example, two tags and a description give the
        // lines TagFormat("a;b") and DescriptionFormat(...), followed by the file content.
        var schema = new clsSchemaXAML
        {
            sName = item.sname,
            bXAML = header + fileContent
        };
        return new LoadingResult<TEntry, clsSchemaXAML>(item, schema);
    }
}
