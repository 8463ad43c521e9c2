using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using OneOf.Types;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using SiMon_Classes;

namespace SiMon_Common.Services;

/// <summary>
/// Creates directories first, then files in parallel, and reports both. A directory failure only
/// prevents the file step when StopOnFirstConflict is set.
/// </summary>
public class FileCreatorService(IExtendedLogger logger) : IFileCreatorService
{
    private readonly IExtendedLogger _Logger = logger;

    public async Task<FileCreatorResults> CreateFiles(IEnumerable<FileToCreate> filesToCreate, FileCreateOptions options)
    {
        var results = new FileCreatorResults();

        // Handle directory related stuff
        var directoryResult = CreateDirectories(filesToCreate, options);

        results.AddDirectoryResults(directoryResult);
        
        // When there is at least one issue with the directories, return without starting the file creation
        if (directoryResult.DirectoriesFailedToCreate.Count > 0 &&
            options.StopOnFirstConflict)
            return results;
        
        // Handle file related stuff
        var fileResult = await CreateFilesInParallel(filesToCreate, options);

        results.AddFileResults(fileResult);

        TryLogResults(results);
        
        return results;
    }

    private void TryLogResults(FileCreatorResults results)
    {
        var numberOfCreatedFiles = results.CreatedFiles.Count;
        var numberOfCreatedDirectories = results.CreatedDirectories.Count;

        _Logger.LogInfo($"Created {numberOfCreatedFiles} files and {numberOfCreatedDirectories} directories");
    }

    private static CreateDirectoriesResult CreateDirectories(IEnumerable<FileToCreate> filesToCreate, FileCreateOptions options)
    {
        // Distinct removes repeated folders, so each directory is attempted once even when many
        // files share it.
        var directoryLocations = filesToCreate.Select(x => x.Location).Distinct();
        
        // Create the directories before creating any files in a parallel fashion
        // Otherwise, there can be issues when concurrently trying to create directories.
        // When there is an issue with creating the directories, the file creation should not start at all.
        var orderedDirectoryLocations = directoryLocations.OrderBy(x => x.Length);

        var createdDirectories = new List<string>();
        var directoryCreationErrors = new List<Error<ErrorData>>();

        foreach (var directory in orderedDirectoryLocations)
        {
            try
            {
                // In dry-run mode nothing is touched, but the directory is still listed as created
                // so the result previews the outcome.
                if (!options.DryRun)
                    Directory.CreateDirectory(directory);

                createdDirectories.Add(directory);
            }
            catch (Exception e)
            {
                var error = new ErrorData(directory, e).AsError();

                directoryCreationErrors.Add(error);

                // Break out early when StopOnFirstConflict is true
                if (options.StopOnFirstConflict)
                    break;
            }
        }

        var result = new CreateDirectoriesResult();
        result.CreatedDirectories.AddRange(createdDirectories);
        result.DirectoriesFailedToCreate.AddRange(directoryCreationErrors);

        return result;
    }

    private async Task<CreateFilesResult> CreateFilesInParallel(IEnumerable<FileToCreate> filesToCreate,
        FileCreateOptions options)
    {
        // The caller's token still cancels the whole loop through the linked source.
        var token = options.Token;

        // Combine the tokens, so this method can internally cancel the parallel loop without affecting the original token.
        using var localTokenSource = new CancellationTokenSource();
        using var linkedTokenSource = CancellationTokenSource.CreateLinkedTokenSource(localTokenSource.Token, token);

        var createdFiles = new ConcurrentBag<FileToCreate>();
        var filesFailedToCreate = new ConcurrentBag<Error<ErrorData>>();

        await Parallel.ForEachAsync(filesToCreate, async (file, loopToken) =>
        {
            // Items that were already scheduled check both tokens here, so once a conflict
            // triggers cancellation the remaining files are skipped instead of written.
            if (loopToken.IsCancellationRequested ||
                linkedTokenSource.IsCancellationRequested)
                return;

            var filePath = file.FullFileLocation;
            var fileExists = File.Exists(filePath);

            // An existing file without overwrite is neither recorded as created nor as failed; it
            // silently drops out of both result lists.
            if (fileExists &&
                !options.OverwriteExistingFiles)
            {
                // Stop the loop when the cancellation should happen instantly when the first error occurs.
                if (options.StopOnFirstConflict)
                    await localTokenSource.CancelAsync();

                // Don't continue processing this file
                return;
            }

            // Create a text/binary file based on the data type
            try
            {
                if (!options.DryRun)
                {
                    // The loop token is passed on so a cancellation can also interrupt a write
                    // that is already running.
                    await CreateFileBasedOnType(file, loopToken);
                }
            }
            catch (Exception e)
            {
                var error = new ErrorData(file.FullFileLocation, e).AsError();

                filesFailedToCreate.Add(error);

                // Don't continue processing this file
                return;
            }

            // Files skipped by dry run are added here too, and so are files whose data type
            // matched no case.
            createdFiles.Add(file);
        });
        
        // Create ordered outputs for better comparison/debugging options
        var result = new CreateFilesResult();
        // ConcurrentBag order depends on thread timing, so sorting makes results from identical
        // input come out in the same order.
        result.CreatedFiles.AddRange(createdFiles.OrderBy(x => x.FullFileLocation));
        result.FilesFailedToCreate.AddRange(filesFailedToCreate.OrderBy(x => x.Value.Message));

        return result;
    }

    /// <summary>
    /// Returns false for an unknown data type without throwing, so no error is recorded for it.
    /// </summary>
    private static async Task<bool> CreateFileBasedOnType(FileToCreate file, CancellationToken token)
    {
        var filePath = file.FullFileLocation;

        switch (file.DataType)
        {
            case FileToCreate.FileDataType.Text:
                await File.WriteAllTextAsync(filePath, file.TextContent, token);
                return true;
            case FileToCreate.FileDataType.Binary:
                await File.WriteAllBytesAsync(filePath, file.ByteContent, token);
                return true;
            default:
                return false;
        }
    }
}
