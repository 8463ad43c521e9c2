/*
 * Collects the outcome of creating files and directories in one place. The extension methods take
 * a per-kind result, append its created items to the matching list, and send failures from both
 * kinds into one shared failure list. Each returns the same instance, so the calls can be chained.
 */
namespace SiMon_Common.Models
{
    using OneOf.Types;
    using SiMon_Common.ReturnValues;
    using System.Collections.Generic;

    public class FileCreatorResults
    {
        public List<string> CreatedDirectories { get; } = new();
        public List<FileToCreate> CreatedFiles { get; } = new();
        public List<Error<ErrorData>> ItemsFailedToCreate { get; } = new();
    }

    internal static class FileCreatorResultsExtensions
    {
        /// <summary>
        /// Appends rather than replaces, so calling it once per batch builds up totals across all
        /// batches.
        /// </summary>
        public static FileCreatorResults AddFileResults(this FileCreatorResults results, CreateFilesResult createFileResult)
        {
            results.CreatedFiles.AddRange(createFileResult.CreatedFiles);
            results.ItemsFailedToCreate.AddRange(createFileResult.FilesFailedToCreate);
            return results;
        }

        public static FileCreatorResults AddDirectoryResults(this FileCreatorResults results, CreateDirectoriesResult createDirectoryResult)
        {
            results.CreatedDirectories.AddRange(createDirectoryResult.CreatedDirectories);
            results.ItemsFailedToCreate.AddRange(createDirectoryResult.DirectoriesFailedToCreate);
            return results;
        }
    }
}
