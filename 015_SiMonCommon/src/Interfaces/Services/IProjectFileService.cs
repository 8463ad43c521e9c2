using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Models;
using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.Interfaces.Services
{
    /// <summary>
    /// Contract for locating a project's csproj file and reading or rewriting its target framework
    /// and project references. The Try methods return false instead of throwing, and their out
    /// value is non-null only when they return true.
    /// </summary>
    public interface IProjectFileService
    {
        /// <summary>
        /// Tries to find the project file name Projctname.csproj in the given directory.
        /// </summary>
        /// <param name="projectDirectory"></param>
        /// <param name="projectFile"></param>
        /// <returns></returns>
        bool TryFindProjectFile(DirectoryInfo projectDirectory, [NotNullWhen(true)] out FileInfo? projectFile);

        /// <summary>
        /// Tries to find the target framework in the project file. Returns false if it cannot be found.
        /// </summary>
        /// <param name="projectFile"></param>
        /// <param name="targetFramework"></param>
        /// <returns></returns>
        bool TryGetTargetFramework(FileInfo projectFile, [NotNullWhen(true)] out string? targetFramework);

        /// <summary>
        /// Updates the target framework in the project file.
        /// </summary>
        /// <param name="projectFile"></param>
        /// <param name="updatedTargetFramework"></param>
        void UpdateTargetFramework(FileInfo projectFile, string updatedTargetFramework);

        /// <summary>
        /// Finds project references within a csproj file.
        /// </summary>
        /// <param name="projectFile"></param>
        /// <returns></returns>
        List<ProjectReferenceInfo> FindProjectReferences(FileInfo projectFile);
    }
}
