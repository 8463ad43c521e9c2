/*
 * Performs directory and file operations (create, delete, size, move, copy and write) and logs
 * failures through an injected logger, returning false instead of throwing for most of them. The
 * public move, copy and write methods take an instructions record, validate it in a matching Can*
 * check, then hand off to an Execute* method. Each of those honours a dryRun flag that skips the
 * filesystem change but keeps the logging. The Verbose property controls whether progress and
 * dry-run messages are logged. Full-access setup is a virtual hook that returns false here, so
 * TryCreateDirectoryWithFullAccess reports success only when a subclass overrides it.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;

using SiMon_Classes;

using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;

namespace SiMon_Common.Services
{
    public class DefaultFileSystemService : IFileSystemService
    {
        private readonly IExtendedLogger _Logger;

        public DefaultFileSystemService(IExtendedLogger logger)
        {
            _Logger = logger;
        }

        /// <summary>
        /// When true, progress and dry-run messages are logged; errors are logged regardless.
        /// </summary>
        public bool Verbose
        {
            get;
            set;
        }

        /// <summary>
        /// Returns the result of SetFullDirectoryAccess whether the directory already existed or
        /// was just created, so with the base hook it returns false even after a successful create.
        /// The out DirectoryInfo is assigned on every path, including failures.
        /// </summary>
        public bool TryCreateDirectoryWithFullAccess(string? folderPath, [NotNullWhen(true)] out DirectoryInfo? directory)
        {
            directory = new DirectoryInfo(folderPath);

            if(directory.Exists)
            {
                return SetFullDirectoryAccess(directory);
            }

            try
            {
                directory.Create();
            }
            catch(Exception ex)
            {
                _Logger.LogError($"Failed to create directory '{folderPath}'", ex);
                return false;
            }

            // A directory that still reports as missing here gives false without any log entry.
            if(directory.Exists == false)
            {
                return false;
            }

            return SetFullDirectoryAccess(directory);
        }

        /// <summary>
        /// Returns true as soon as the directory exists or Create does not throw; no access changes
        /// are attempted.
        /// </summary>
        public bool TryCreateDirectory(string? folderPath, [NotNullWhen(true)] out DirectoryInfo? directory)
        {
            directory = new DirectoryInfo(folderPath);

            if(directory.Exists)
            {
                return true;
            }

            try
            {
                directory.Create();
            }
            catch(Exception ex)
            {
                _Logger.LogError($"Failed to create directory '{folderPath}'", ex);
                return false;
            }

            return true;
        }

        public void DeleteDirectory(string? folderPath, bool recursive = false)
        {
            // No checks or catching here: a missing directory, or a non-empty one with recursive
            // false, raises the exception from Directory.Delete to the caller.
            Directory.Delete(folderPath, recursive);
        }

        public long GetDirectorySize(string? folderPath)
        {
            // Null, blank or missing paths give 0 rather than an error.
            if (string.IsNullOrWhiteSpace(folderPath))
            {
                return 0;
            }

            if (Directory.Exists(folderPath) == false)
            {
                return 0;
            }

            // https://learn.microsoft.com/en-us/dotnet/standard/io/how-to-compute-the-size-of-a-directory
            var di = new DirectoryInfo(folderPath);
            // Sums the byte length of every file in the tree, subfolders included; e.g. files of
            // 100 and 250 bytes in a subfolder give 350. Folders themselves add nothing.
            return di.EnumerateFiles("*.*", SearchOption.AllDirectories).Sum(fi => fi.Length);
        }

        /// <summary>
        /// Needs to be overriden by platform-specific implementation, by default nothing is done
        /// </summary>
        /// <param name="directory"></param>
        /// <returns></returns>
        public virtual bool SetFullDirectoryAccess(DirectoryInfo directory)
        {
            // no-op by default
            return false;
        }

        public bool MoveDirectory(DirectoryMoveInstructions instructions, bool dryRun)
        {
            var source = instructions.Source;
            var target = instructions.Target;

            // Returns false without moving when the source is missing or the target already
            // exists, as decided by CanMoveDirectory.
            if(CanMoveDirectory(source, target) == false)
            {
                return false;
            }

            return ExecuteMove(source, target, dryRun);
        }


        public bool CopyDirectory(DirectoryCopyInstructions instructions, bool dryRun)
        {
            // Positional deconstruction, so the variable order must match the record's
            // deconstructor.
            var (source, target, overwrite, skip, copySourceFolder) = instructions;

            if (CanCopyDirectory(source, target) == false)
            {
                return false;
            }

            return ExecuteCopyDirectory(source, target, overwrite, skip, dryRun, copySourceFolder);
        }

        public bool CopyFile(FileCopyInstructions instructions, bool dryRun)
        {
            // With targetIsDirectory the file keeps its name and lands inside target, which is
            // created if needed.
            var (source, target, overwrite, targetIsDirectory) = instructions;

            if (CanCopyFile(source, target) == false)
            {
                return false;
            }

            return ExecuteCopyFile(source, target, overwrite, targetIsDirectory, dryRun);
        }

        public bool WriteFile(FileToCreate fileToCreate, bool dryRun)
        {
            var directory = fileToCreate.Location;

            if (string.IsNullOrWhiteSpace(directory))
            {
                _Logger.LogError("File location cannot be empty");
                return false;
            }

            var fullFileLocation = fileToCreate.FullFileLocation;

            if (string.IsNullOrWhiteSpace(fullFileLocation))
            {
                _Logger.LogError("Full file location cannot be empty");
                return false;
            }

            // Runs before the dry-run check, so even a dry run creates the parent folder and skips
            // only the file write. Calls the private one-argument overload, which logs its own
            // exception.
            if (TryCreateDirectory(directory) == false)
            {
                _Logger.LogError($"Cannot write file '{fullFileLocation}', because its parent directory cannot be created");
                return false;
            }

            if (dryRun)
            {
                if (Verbose)
                {
                    _Logger.LogInfo($"(action will not be performed, since dry-run is true)");
                }
            }
            else
            {
                // Actually write the file
                File.WriteAllText(fullFileLocation, fileToCreate.TextContent);
            }

            // On a dry run this means both paths are non-blank and the parent folder exists.
            return true;
        }

        private bool ExecuteMove(string source, string target, bool dryRun)
        {
            if (Verbose)
            {
                _Logger.LogInfo($"Moving '{source}' to '{target}' ..");
            }

            if (dryRun)
            {
                if (Verbose)
                {
                    _Logger.LogTrace($"(action will not be performed, since dry-run is true)");
                }
            }
            else
            {
                // Actually do the move

                try
                {
                    // Throws, and so returns false, for example when source and target are on
                    // different volumes.
                    Directory.Move(source, target);
                }
                catch (Exception ex)
                {
                    _Logger.LogError($"Exception while trying to move directory", ex);
                    return false;
                }
            }

            if (Verbose)
            {
                _Logger.LogInfo($"Moving '{source}' to '{target}' finished without errors");
            }

            return true;
        }

        private bool ExecuteCopyFile(string source, string target, bool overwrite, bool targetIsDirectory, bool dryRun)
        {
            if (Verbose)
            {
                _Logger.LogInfo($"Copying '{source}' to '{target}' ..");
            }

            if (dryRun)
            {
                if (Verbose)
                {
                    _Logger.LogTrace($"(action will not be performed, since dry-run is true)");
                }
            }
            else
            {
                try
                {
                    if(targetIsDirectory)
                    {
                        // For a directory target the final path is the folder plus the source
                        // file's name; e.g. source C:\a\log.txt and target D:\out give
                        // D:\out\log.txt.
                        var dir = new DirectoryInfo(target);
                        if(dir.Exists == false)
                        {
                            dir.Create();
                        }

                        var sourceFile = new FileInfo(source);
                        var fileName = sourceFile.Name;

                        target = Path.Combine(dir.FullName, fileName);
                    }

                    // With overwrite false an existing target file makes File.Copy throw, which is
                    // logged and returned as false.
                    File.Copy(source, target, overwrite);
                }
                catch (Exception ex)
                {
                    _Logger.LogError($"Exception while trying to copy directory", ex);
                    return false;
                }
            }

            if (Verbose)
            {
                _Logger.LogInfo($"Copying '{source}' to '{target}' finished without errors");
            }

            return true;
        }

        private bool ExecuteCopyDirectory(string source, string target, bool overwrite, bool skip, bool dryRun, bool copySourceFolder)
        {
            if (Verbose)
            {
                _Logger.LogInfo($"Copying '{source}' to '{target}' ..");
            }

            if (dryRun)
            {
                if (Verbose)
                {
                    _Logger.LogTrace($"(action will not be performed, since dry-run is true)");
                }
            }

            // Unlike move and file copy, the copy runs even on a dry run: CopyFilesRecursively
            // applies dryRun itself to each folder and file.
            try
            {
                CopyFilesRecursively(source, target, overwriteFiles: overwrite, skipFileIfExists: skip, dryRun, copySourceFolder);
            }
            catch (Exception ex)
            {
                _Logger.LogError($"Exception while trying to copy directory", ex);
                return false;
            }

            if (Verbose)
            {
                _Logger.LogInfo($"Copying '{source}' to '{target}' finished without errors");
            }

            return true;
        }

        /// <summary>
        /// With copySourceFolder, the source folder's own name is appended to target, so copying
        /// C:\data to D:\backup fills D:\backup\data instead of D:\backup. Folders are created
        /// before files so every file has a parent to be copied into.
        /// </summary>
        private void CopyFilesRecursively(string source, string target, bool overwriteFiles = true, bool skipFileIfExists = false, bool dryRun = false, bool copySourceFolder = false)
        {
            if (copySourceFolder)
            {
                var sourceDi = new DirectoryInfo(source);
                var sourceFolderName = sourceDi.Name;

                if (sourceFolderName == null)
                {
                    _Logger.LogWarning($"Source folder name was null");
                    return;
                }

                target = Path.Combine(target, sourceFolderName);
            }

            CreateAllDirectories(source, target, dryRun);
            CopyAllFiles(source, target, overwriteFiles: overwriteFiles, skipFileIfExists: skipFileIfExists, dryRun: dryRun);
        }

        private void CreateAllDirectories(string source, string target, bool dryRun = false)
        {
            if (dryRun)
            {
                if (Verbose)
                {
                    _Logger.LogTrace($"Skipping creating directory: '{target}' (dry-run)");
                }
            }
            else
            {
                Directory.CreateDirectory(target);
            }

            // Mirrors every subfolder of source at any depth; target folders that already exist
            // are left alone.
            foreach (string directory in Directory.GetDirectories(source, "*", SearchOption.AllDirectories))
            {
                // Maps paths by text replacement of the source path; e.g. source C:\s and target
                // D:\t turn C:\s\x\y into D:\t\x\y.
                string targetDirectory = directory.Replace(source, target);

                if (Directory.Exists(targetDirectory))
                {
                    continue;
                }

                if (dryRun)
                {
                    if (Verbose)
                    {
                        _Logger.LogTrace($"Skipping creating directory: '{targetDirectory}' (dry-run)");
                    }
                }
                else
                {
                    Directory.CreateDirectory(targetDirectory);
                }
            }
        }

        private void CopyAllFiles(string source, string target, bool overwriteFiles = true, bool skipFileIfExists = false, bool dryRun = false)
        {
            // One flat list of every file under source, subfolders included, each mapped like the
            // folders above.
            foreach (string file in Directory.GetFiles(source, "*.*", SearchOption.AllDirectories))
            {
                string targetFile = file.Replace(source, target);

                // With overwrite off, an existing target file is skipped when skip is set.
                // Otherwise an exception is thrown, so the caller reports the copy as failed.
                if (File.Exists(targetFile) && !overwriteFiles)
                {
                    if (skipFileIfExists)
                    {
                        continue;
                    }
                    else
                    {
                        throw new IOException($"Target file '{targetFile}' already exists");
                    }
                }

                // The overwrite and skip check above still runs on a dry run, so a dry run fails
                // on an existing file just as a real copy would.
                if (dryRun)
                {
                    if (Verbose)
                    {
                        _Logger.LogTrace($"Skipping copying file: '{targetFile}' (dry-run)");
                    }
                }
                else
                {
                    // overwriteFiles is passed on, so when it is true an existing file is
                    // replaced.
                    File.Copy(file, targetFile, overwriteFiles);
                }
            }
        }

        private bool CanMoveDirectory(string source, string target)
        {
            // Requires an existing source and a target that does not yet exist, since
            // Directory.Move does not merge into an existing folder.
            if (string.IsNullOrWhiteSpace(source) || !Directory.Exists(source))
            {
                _Logger.LogError($"Source '{source}' does not exist?");
                return false;
            }

            if (string.IsNullOrWhiteSpace(source) || Directory.Exists(target))
            {
                _Logger.LogError($"Target '{target}' does already exist");
                return false;
            }

            return true;
        }

        private bool CanCopyDirectory(string source, string target)
        {
            if (string.IsNullOrWhiteSpace(source) || !Directory.Exists(source))
            {
                _Logger.LogError($"Source '{source}' does not exist?");
                return false;
            }

            // Copies may go into an existing folder, so the target only has to be non-blank.
            if (string.IsNullOrWhiteSpace(target))
            {
                _Logger.LogError($"Target '{target}' is a invalid path");
                return false;
            }

            return true;
        }

        private bool CanCopyFile(string source, string target)
        {
            // The source must be an existing file; the target only has to be non-blank.
            if (string.IsNullOrWhiteSpace(source) || !File.Exists(source))
            {
                _Logger.LogError($"Source '{source}' does not exist?");
                return false;
            }

            if (string.IsNullOrWhiteSpace(target))
            {
                _Logger.LogError($"Target '{target}' is a invalid path");
                return false;
            }

            return true;
        }

        private bool TryCreateDirectory(string location)
        {
            // Any exception, including one from a null or malformed path, is logged and turned
            // into false.
            try
            {
                var dir = new DirectoryInfo(location);

                if(dir.Exists)
                {
                    return true;
                }

                dir.Create();

                return true;
            }
            catch(Exception ex)
            {
                _Logger.LogError($"Exception while trying to create directory: '{location}'", ex);
                return false;
            }
        }
    }
}
