using OneOf.Types;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Models;

/// <summary>
/// The files created and the errors of those that failed.
/// </summary>
public class CreateFilesResult
{
    public List<FileToCreate> CreatedFiles { get; } = new();
    public List<Error<ErrorData>> FilesFailedToCreate { get; } = new();
}

/// <summary>
/// The directories created and the errors of those that failed.
/// </summary>
public class CreateDirectoriesResult
{
    public List<string> CreatedDirectories { get; } = new();
    public List<Error<ErrorData>> DirectoriesFailedToCreate { get; } = new();
}
