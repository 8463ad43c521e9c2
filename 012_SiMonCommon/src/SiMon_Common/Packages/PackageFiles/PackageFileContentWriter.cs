/*
 * Turns one source file into a package entry. It creates a description entry of the configured
 * type, then either copies the file unchanged or writes only the marked block of its lines into
 * the staging directory, and finally adds the entry to the package description. During extraction,
 * annotation lines are removed from the output and their information is stored on the entry. That
 * is why the entry is created before the content is written.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.Utility;
using System.Text;
using Contracts = SiMon_Common.Packages.Contracts;

namespace SiMon_Common.Packages.PackageFiles
{
    /// <summary>
    /// Writes export content from source files into the package directory and registers
    /// the resulting entries in the package description.
    /// </summary>
    public class PackageFileContentWriter : Contracts.IPackageFileContentWriter
    {
        private readonly IExtendedLogger _Logger;

        public PackageFileContentWriter(IExtendedLogger logger)
        {
            _Logger = logger;
        }

        /// <summary>
        /// Creates an entry of the appropriate type, writes the (possibly extracted) content
        /// to the target path, and adds the entry to <paramref name="packageInfo" />.
        /// </summary>
        /// <param name="sourceFilePath">Full path to the source file.</param>
        /// <param name="targetDirectory">Target directory inside the package staging area.</param>
        /// <param name="packageInfo">Package being assembled; entry is added here on success.</param>
        /// <param name="exportInfo">Export rules for this content type.</param>
        /// <returns>
        /// <c>true</c> when the file was written and the entry was registered;
        /// <c>false</c> on any recoverable error (logged via <see cref="_Logger"/>).
        /// </returns>
        public bool WriteFileContent(string sourceFilePath, string targetDirectory,
            PackageInformation packageInfo, PackageContentExportInformation exportInfo)
        {
            var originalName = Path.GetFileName(sourceFilePath)!;
            var itemName = Path.GetFileNameWithoutExtension(sourceFilePath)!;

            // Images keep their extension; other content uses the bare file name. For example,
            // Main.xaml is written as Main, and Main also becomes the entry's sname.
            var name = itemName;
            if (exportInfo.PackageContentType == PackageContentType.Image)
            {
                name = originalName;
            }

            var targetFilePath = Path.Combine(targetDirectory, name);

            // A null entry means creating it failed, and that failure has already been logged.
            var entry = CreateDescriptionEntry(exportInfo, name);
            if (entry is null) return false;

            var writeOk = WriteFileContent(sourceFilePath, targetFilePath, entry, exportInfo);
            if (!writeOk)
            {
                _Logger.LogError($"Failed to write/copy entry of type {entry.GetType().Name} from {sourceFilePath} to {targetFilePath}");
                return false;
            }

            // The entry is added only after its file was written, so a failed write leaves the
            // description unchanged.
            var addSuccess = packageInfo.Description.AddEntry(entry);
            if (!addSuccess)
            {
                _Logger.LogError("Failed to add entry of type " + entry.GetType().Name);
                return false;
            }

            return true;
        }

        private static bool WriteFileContent(string sourceFilePath, string targetFilePath, PMEntryBase entry, PackageContentExportInformation exportInfo)
        {
            // A full copy does not scan for annotations, so the entry keeps its default tags,
            // description and overwriteable flag.
            if (exportInfo.CopyCompletely)
            {
                return CopyFileContent(sourceFilePath, targetFilePath);
            }

            return LoadAndWriteFileContent(sourceFilePath, targetFilePath, entry, exportInfo);
        }

        private static bool CopyFileContent(string sourceFilePath, string targetFilePath)
        {
            // The true flag overwrites a target file left over from an earlier run.
            File.Copy(sourceFilePath, targetFilePath, true);

            return true;
        }

        private static bool LoadAndWriteFileContent(string sourceFilePath, string targetFilePath,
            PMEntryBase entry, PackageContentExportInformation exportInfo)
        {
            var fileLines = File.ReadAllLines(sourceFilePath);

            var lineIndexFinder = new LineIndexFinder(exportInfo);

            // Neither index includes the marker lines themselves; LineIndexFinder returns 0 when a
            // marker is not found.
            var firstLine = lineIndexFinder.GetStartIndex(fileLines);
            var lastLine = lineIndexFinder.GetEndIndex(fileLines);

            var trimFirstContentLine = exportInfo.TrimFirstContentLine;

            var content = GetFileContent(entry, fileLines, firstLine, lastLine, trimFirstContentLine);

            // The XAML fixes run on the extracted text, after the annotation lines have been
            // removed.
            if (exportInfo.ApplyXamlReplaceFixes)
            {
                content = XamlReplaceTagBindingFixer.FixCode(content);
            }

            File.WriteAllText(targetFilePath, content);

            return true;
        }

        private static string GetFileContent(PMEntryBase entry, string[] fileLines, int startingLine,
            int endLine, bool trimFirstContentLine = false)
        {
            var resultBuilder = new StringBuilder();

            // A 0 from either index means there is no usable block, so an empty file is written.
            // When the start lies after the end, the loop does not run and the result is also
            // empty.
            if (startingLine <= 0 || endLine <= 0) return string.Empty;

            for (var index = startingLine; index <= endLine; index++)
            {
                var currentLine = fileLines[index];

                var trimmed = currentLine.Trim();

                // Annotation lines are used up here: they update the entry and are left out of the
                // output.
                var isAnnotation = CheckLineForAnnotations(currentLine, entry);
                if (isAnnotation) continue;

                // Only the line at startingLine is trimmed. If that line is an annotation, it is
                // skipped and no other line gets trimmed.
                if (trimFirstContentLine &&
                    index == startingLine)
                {
                    resultBuilder.AppendLine(trimmed);
                }
                else
                {
                    resultBuilder.AppendLine(currentLine);
                }
            }

            return resultBuilder.ToString();
        }

        /// <summary>
        /// The first matching type pattern decides which annotations apply; any other entry type
        /// has no annotations and keeps every line.
        /// </summary>
        private static bool CheckLineForAnnotations(string currentLine, PMEntryBase entry) => entry switch
        {
            PMallgMacroCodeEntry mglEntry => CheckLineForEntry(currentLine),
            PMmacroEntry macroEntry => CheckLineForEntry(currentLine, macroEntry),
            PMmacroTemplateEntry macroTemplateEntry => CheckLineForEntry(currentLine, macroTemplateEntry),
            PMSchemaBase schemaEntry => CheckLineForEntry(currentLine, schemaEntry),
            _ => false
        };

        /// <summary>
        /// Lines that declare the cache variable are dropped from the extracted code, compared
        /// without regard to case.
        /// </summary>
        private static bool CheckLineForEntry(string currentLine)
        {
            if (currentLine.Contains("Cache As clsCache", StringComparison.OrdinalIgnoreCase))
                return true;

            return false;
        }

        private static bool CheckLineForEntry(string currentLine, PMmacroEntry entry)
        {
            if (ExportContentLineAnalyser.TryGetDoNotOverrideMacro(currentLine))
            {
                // A do-not-override marker clears the overwriteable flag on the entry, and the
                // marker line itself is removed.
                entry.overwriteable = false;
                return true;
            }

            return false;
        }

        private static bool CheckLineForEntry(string currentLine, PMmacroTemplateEntry entry)
        {
            if (ExportContentLineAnalyser.TryGetDoNotOverrideMacro(currentLine))
            {
                entry.overwriteable = false;
                return true;
            }

            return false;
        }

        private static bool CheckLineForEntry(string currentLine, PMSchemaBase entry)
        {
            // The checks run in the order tags, description, do-not-override, so one line counts
            // as at most one of them. Tags accumulate across lines, while a later description line
            // replaces an earlier one.
            if (ExportContentLineAnalyser.TryGetTags(currentLine, out var tags))
            {
                entry.tags.AddRange(tags);
                return true;
            }

            if (ExportContentLineAnalyser.TryGetDescription(currentLine, out var description))
            {
                entry.description = description;
                return true;
            }

            if (ExportContentLineAnalyser.TryGetDoNotOverrideXaml(currentLine))
            {
                entry.overwriteable = false;
                return true;
            }

            return false;
        }

        private PMEntryBase? CreateDescriptionEntry(PackageContentExportInformation exportInfo, string name)
        {
            // A missing entry type throws outside the try block, so the exception reaches the
            // caller instead of becoming a null result.
            var type = exportInfo.EntryType
                    ?? throw new InvalidOperationException("No entry type defined");

            try
            {
                // If the created object is not a PMEntryBase, the exception thrown here is handled
                // by the catch below, so it is logged again and null is returned.
                if (Activator.CreateInstance(type) is not PMEntryBase result)
                {
                    _Logger.LogError("Failed to create entry of type " + type?.Name);
                    throw new InvalidOperationException("Failed to create entry of type " + type?.Name);
                }

                result.sname = name;

                return result;
            }
            catch (Exception ex)
            {
                _Logger.LogError($"Exception while trying to create entry of type {type?.Name}: {ex}");
            }

            return null;
        }
    }
}
