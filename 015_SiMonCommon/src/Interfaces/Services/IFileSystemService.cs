/*
 * Wraps directory and file operations. The Try methods return the DirectoryInfo only when they
 * return true. Move, copy and write take a dryRun flag and return a success result. Verbose is a
 * settable switch, and the path arguments of the directory methods accept null.
 */
using System.Diagnostics.CodeAnalysis;
using SiMon_Common.Models;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Directory and file operations, each with a dry-run mode.
/// </summary>
public interface IFileSystemService
{
    bool Verbose { get; set; }

    bool TryCreateDirectoryWithFullAccess(string? folderPath, [NotNullWhen(true)] out DirectoryInfo? directory);

    bool TryCreateDirectory(string? folderPath, [NotNullWhen(true)] out DirectoryInfo? directory);

    void DeleteDirectory(string? folderPath, bool recursive = false);

    long GetDirectorySize(string? folderPath);

    bool SetFullDirectoryAccess(DirectoryInfo directory);

    bool MoveDirectory(DirectoryMoveInstructions instructions, bool dryRun);

    bool CopyDirectory(DirectoryCopyInstructions instructions, bool dryRun);

    bool CopyFile(FileCopyInstructions instructions, bool dryRun);

    bool WriteFile(FileToCreate fileToCreate, bool dryRun);
}
