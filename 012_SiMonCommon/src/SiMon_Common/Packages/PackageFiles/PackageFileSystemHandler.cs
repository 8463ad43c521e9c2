/*
 * Checks the export's source and target directories, taking their paths from the settings given at
 * construction. The source must already exist. The target is emptied when it exists and cleaning
 * is enabled; otherwise it is created. Failures are logged through the logger and returned as
 * false instead of being thrown. The target is prepared only after the source check passes.
 */
using System.Diagnostics.CodeAnalysis;
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.PackageFiles;

public class PackageFileSystemHandler : IPackageFileSystemHandler
{
    private readonly ExportToPackageFileSettings _Settings;
    private readonly IExtendedLogger _Logger;

    public PackageFileSystemHandler(ExportToPackageFileSettings settings, IExtendedLogger logger)
    {
        _Settings = settings;
        _Logger = logger;
    }

    public bool CheckSettingsPathParameter()
    {
        DirectoryInfo sourceDirectory = new(_Settings.SourcePath);

        if (!Exists(sourceDirectory, "Source path"))
            return false;

        // This is reached only when the source exists, so a missing source leaves the target
        // untouched.
        var isPreparationOk = TryToPrepareTargetDirectory();
        return !isPreparationOk
            ? false
            : true;
    }

    private bool TryToPrepareTargetDirectory()
    {
        DirectoryInfo targetDirectory = new(_Settings.TargetPath);

        var exists = targetDirectory.Exists;
        var shouldCleanTarget = _Settings.CleanTargetDirectory;

        // When cleaning is not requested, control falls through to Create,
        // which leaves an existing directory and its contents in place and still reports success.
        if (exists && shouldCleanTarget)
        {
            // The directory itself is kept; only its contents are removed.
            return TryToCleanTargetDirectory(targetDirectory);
        }
        else
            return TryToCreateTargetDirectory(targetDirectory);
    }

    /// <summary>
    /// Files are deleted first, then each subdirectory with all its contents. The first exception
    /// stops the loop and returns false, which can leave the directory partly cleaned.
    /// </summary>
    private bool TryToCleanTargetDirectory(DirectoryInfo targetDirectory)
    {
        try
        {
            foreach (var file in targetDirectory.GetFiles())
                file.Delete();
            foreach (var sub in targetDirectory.GetDirectories())
                sub.Delete(true);

            return true;
        }
        catch (Exception ex)
        {
            _Logger.LogError(
                $"Failed to clean target directory: {targetDirectory.FullName}, reason: {ex}");
            return false;
        }
    }

    private bool TryToCreateTargetDirectory(DirectoryInfo targetDirectory)
    {
        try
        {
            targetDirectory.Create();
            // Success is judged by whether the directory exists after Create. Create also succeeds
            // for a directory that already exists, keeping its contents.
            return targetDirectory.Exists;
        }
        catch (Exception ex)
        {
            _Logger.LogError($"Could not create target directory: {targetDirectory.FullName}, reason: {ex}");
            return false;
        }
    }

    /// <summary>
    /// NotNullWhen(true) lets nullable analysis treat directory as non-null after a true result. A
    /// null or missing directory logs a warning with the description.
    /// </summary>
    public bool Exists([NotNullWhen(true)] DirectoryInfo directory, string description)
    {
        if (directory == null || !directory.Exists)
        {
            _Logger.LogWarning($"Path incorrect or does not exist: " + description);
            return false;
        }
        else
            return true;
    }
}
