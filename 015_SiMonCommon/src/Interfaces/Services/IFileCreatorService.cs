using SiMon_Common.Models;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Creates the folders and files of a list of files to create.
/// </summary>
public interface IFileCreatorService
{
    Task<FileCreatorResults> CreateFiles(IEnumerable<FileToCreate> filesToCreate, FileCreateOptions options);
}
