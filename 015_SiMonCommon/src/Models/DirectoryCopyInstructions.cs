namespace SiMon_Common.Models;

/// <summary>
/// A directory to copy: overwrite existing files, skip existing files, and whether the source folder
/// itself goes below the target.
/// </summary>
public record DirectoryCopyInstructions(string Source, string Target, bool Overwrite = true, bool Skip = false, bool CopySourceFolder = false);

/// <summary>
/// A directory to move.
/// </summary>
public record DirectoryMoveInstructions(string Source, string Target);
