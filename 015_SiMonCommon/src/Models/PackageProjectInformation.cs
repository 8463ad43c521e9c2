/*
 * Describes one package project folder as plain settable values, and groups such descriptions for
 * one packages folder of a SiMon root. Nothing here reads the folder, so every flag and path holds
 * whatever its setter wrote.
 */
namespace SiMon_Common.Models;

/// <summary>
/// What a package project folder holds: framework, naming flags, known files and subfolders, stray
/// root files and project references.
/// </summary>
public class PackageProjectInformation(string projectDirectoryPath, string projectName)
{
    /// <summary>
    /// Fixed at construction; every other value starts as false, string.Empty or an empty list.
    /// </summary>
    public string ProjectDirectoryPath { get; } = projectDirectoryPath;
    public string ProjectName { get; } = projectName;

    /// <summary>
    /// The framework and naming flags are independent of each other, so several or none may be
    /// true.
    /// </summary>
    public bool HasWindowsFramework { get; set; }
    public bool IsNamedWPFProject { get; set; }
    public bool IsNamedAvaloniaProject { get; set; }
    public bool IsNamedXamarinProject { get; set; }

    /// <summary>
    /// Each Has flag pairs with the path after it, which stays string.Empty until set; the class
    /// does not tie the two together, so check the flag before using the path.
    /// </summary>
    public bool HasVersionFile { get; set; }
    public string VersionFilePath { get; set; } = string.Empty;
    public bool HasDependenciesFile { get; set; }
    public string DependenciesFilePath { get; set; } = string.Empty;

    public bool HasCommonMacroCode { get; set; }
    public string CommonMacroCodeDirectoryPath { get; set; } = string.Empty;
    public bool HasMacros { get; set; }
    public string MacrosDirectoryPath { get; set; } = string.Empty;
    public bool HasMacroTemplates { get; set; }
    public string MacroTemplatesDirectoryPath { get; set; } = string.Empty;
    public bool HasMacroEditorPages { get; set; }
    public string HasMacroEditorPagesDirectoryPath { get; set; } = string.Empty;
    public bool HasImages { get; set; }
    public string ImagesDirectoryPath { get; set; } = string.Empty;
    public bool HasXamlFiles { get; set; }
    public string XamlDirectoryPath { get; set; } = string.Empty;
    public bool HasXamlStylesFiles { get; set; }
    public string XamlStyleDirectoryPath { get; set; } = string.Empty;
    public bool HasProjectHelpers { get; set; }
    public string ProjectHelpersDirectoryPath { get; set; } = string.Empty;

    /// <summary>
    /// Set on its own; the list below is get-only, but the caller adds its entries.
    /// </summary>
    public bool HasUnexpectedFilesInProjectRoot { get; set; }
    public List<string> UnexpectedFilesInProjectRoot { get; } = new();

    /// <summary>
    /// Get-only, so the list itself cannot be swapped; references are added to it by whoever fills
    /// the instance.
    /// </summary>
    public List<ProjectReferenceInfo> ProjectReferences { get; } = new();
}

/// <summary>
/// The package projects found below one packages folder of a SiMon root.
/// </summary>
public class PackageProjectInformationCollection(string simonRootPath, string packageProjectsPath) : List<PackageProjectInformation>
{
    /// <summary>
    /// The collection is itself the List of projects; these two paths are fixed at construction and
    /// record where the projects were looked for.
    /// </summary>
    public string SimonRootPath { get; } = simonRootPath;
    public string PackageProjectsPath { get; } = packageProjectsPath;
}
