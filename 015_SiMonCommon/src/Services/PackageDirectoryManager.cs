/*
 * Finds and describes package projects under a root directory by scanning each immediate
 * subdirectory of a package folder. For every subdirectory, the project file service supplies the
 * project file, its target framework and its project references. The manager then adds flags and
 * paths for well-known files and folders, and lists any stray root files. Errors come back as
 * OneOf error values after being logged, rather than as exceptions. Directories with no project
 * file or no readable target framework are skipped with a trace message.
 */
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using SiMonPackageSplitter.Services;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;

namespace SiMon_Common.Services
{
	public class PackageDirectoryManager : IPackageDirectoryManager
	{
		public PackageDirectoryManager(IProjectFileService projectFileService, IExtendedLogger logger)
		{
			_ProjectFileService = projectFileService;
			_Logger = logger;
		}

		/// <summary>
		/// Returns the package folder at &lt;root&gt;/SiMon_Packages/SiMon_Packages/Pakete. Both a
		/// missing root and a missing package folder give an error result.
		/// </summary>
		public OneOf<DirectoryInfo, Error<ErrorData>> GetLegacyPackagePath(DirectoryInfo simonRootDirectory)
		{
			if (!simonRootDirectory.Exists)
			{
				string errorMessage = "Invalid simon root directory path: null or empty";
				_Logger.LogError(errorMessage);
				return errorMessage.AsError();
			}

			string legacyPackagePath = Path.Combine(simonRootDirectory.FullName, "SiMon_Packages", "SiMon_Packages", "Pakete");
			DirectoryInfo legacyPackageDirectory = new DirectoryInfo(legacyPackagePath);

			if (!legacyPackageDirectory.Exists)
			{
				string errorMessage = $"Expected package directory does not exist: '{legacyPackageDirectory.FullName}'";
				_Logger.LogWarning(errorMessage);
				return errorMessage.AsError();
			}

			return legacyPackageDirectory;
		}

		/// <summary>
		/// Unlike the legacy lookup, a missing &lt;root&gt;/SiMon_Packages/PackageProjects folder
		/// is created rather than reported. Only a missing root gives an error.
		/// </summary>
		public OneOf<DirectoryInfo, Error<ErrorData>> GetUpdatedPackagePath(DirectoryInfo simonRootDirectory)
		{
			if (!simonRootDirectory.Exists)
			{
				string errorMessage = "Invalid simon root directory path: null or empty";
				_Logger.LogError(errorMessage);
				return errorMessage.AsError();
			}

			string updatedPackagePath = Path.Combine(simonRootDirectory.FullName, "SiMon_Packages", "PackageProjects");
			DirectoryInfo updatedPackageDirectory = new DirectoryInfo(updatedPackagePath);

			if (!updatedPackageDirectory.Exists)
			{
				updatedPackageDirectory.Create();
			}

			return updatedPackageDirectory;
		}

		/// <summary>
		/// Gives the path from &lt;packageDirectory&gt;/ProjectFolder up to the root. For root
		/// C:\Simon and package C:\Simon\SiMon_Packages\PackageProjects\Foo, the result is
		/// ..\..\..\.. (four levels up).
		/// </summary>
		public OneOf<string, Error<ErrorData>> FindRelativePathToSimonRoot(DirectoryInfo simonRoot, DirectoryInfo packageDirectory)
		{
			string simonRootFullName = simonRoot.FullName;
			string packageProjectFullName = Path.Combine(packageDirectory.FullName, "ProjectFolder");
			string relativePath = Path.GetRelativePath(packageProjectFullName, simonRootFullName);
			// Path.GetRelativePath returns the target path itself when the two paths share no
			// root, for example when they are on different drives. That case is treated as a
			// failure.
			if (relativePath.Equals(simonRootFullName))
			{
				string errorMessage = $"Failed to build relative path, because '{packageProjectFullName}' is not part of '{simonRootFullName}'";
				_Logger.LogWarning(errorMessage);
				return errorMessage.AsError();
			}
			return relativePath;
		}

		public FoundPackageProjectsResult FindPackageProjectsFromRoot(string simonRootPath)
		{
			DirectoryInfo simonRootDirectory = new DirectoryInfo(simonRootPath);
			return FindPackageProjectsFromRoot(simonRootDirectory);
		}

		/// <summary>
		/// Scans only the legacy package folder. A failed lookup passes its error straight through
		/// as the result.
		/// </summary>
		public FoundPackageProjectsResult FindPackageProjectsFromRoot(DirectoryInfo simonRootDirectory)
		{
			OneOf<DirectoryInfo, Error<ErrorData>> legacyPackagePath = GetLegacyPackagePath(simonRootDirectory);
			if (!legacyPackagePath.TryPickT0(out DirectoryInfo? packageDirectory, out Error<ErrorData> errorData))
			{
				return errorData;
			}

			PackageProjectInformationCollection information = new PackageProjectInformationCollection(simonRootDirectory.FullName, packageDirectory.FullName);
			List<PackageProjectInformation> packageDirectoriesInformation = FindPackageProjects(packageDirectory);
			foreach (PackageProjectInformation packageInformation in packageDirectoriesInformation)
			{
				information.Add(packageInformation);
			}

			return information;
		}

		/// <summary>
		/// Scans the given folder directly, with no existence check or creation step, so callers
		/// must pass a folder that exists.
		/// </summary>
		public FoundPackageProjectsResult FindPackageProjectsInDirectory(DirectoryInfo simonRootDirectory, DirectoryInfo packageProjectsDirectory)
		{
			PackageProjectInformationCollection information = new PackageProjectInformationCollection(simonRootDirectory.FullName, packageProjectsDirectory.FullName);
			List<PackageProjectInformation> packageDirectoriesInformation = FindPackageProjects(packageProjectsDirectory);
			foreach (PackageProjectInformation packageInformation in packageDirectoriesInformation)
			{
				information.Add(packageInformation);
			}

			return information;
		}

		/// <summary>
		/// Only immediate subdirectories are examined, and each one is treated as a candidate
		/// project.
		/// </summary>
		private List<PackageProjectInformation> FindPackageProjects(DirectoryInfo packageProjectsDirectory)
		{
			List<PackageProjectInformation> result = new List<PackageProjectInformation>();

			DirectoryInfo[] foundDirectories = packageProjectsDirectory.GetDirectories();
			foreach (DirectoryInfo projectDirectory in foundDirectories)
			{
				if (!TryGetProjectInformation(projectDirectory, out PackageProjectInformation? information))
				{
					_Logger.LogTrace($"Found no project information in: '{projectDirectory.FullName}', skipping ..");
					continue;
				}

				result.Add(information);
			}

			return result;
		}

		/// <summary>
		/// Returns false, leaving information null, when there is no project file or no target
		/// framework. Every other check below only sets optional flags and never causes a skip.
		/// </summary>
		private bool TryGetProjectInformation(DirectoryInfo projectDirectory, [NotNullWhen(true)] out PackageProjectInformation? information)
		{
			information = null;
			if (!_ProjectFileService.TryFindProjectFile(projectDirectory, out FileInfo? projectFile))
			{
				return false;
			}

			if (!_ProjectFileService.TryGetTargetFramework(projectFile, out string? targetFramework))
			{
				return false;
			}

			// The directory's own name becomes the project name.
			information = new PackageProjectInformation(projectDirectory.FullName, projectDirectory.Name);
			// A target framework such as net6.0-windows sets the Windows flag, because the check
			// looks for "-windows" ignoring case.
			if (IsWindowsFramework(targetFramework))
			{
				information.HasWindowsFramework = true;
			}

			// The WPF, Avalonia and Xamarin flags come only from the project file name, not from
			// its content. For example, Foo.Avalonia.csproj counts as an Avalonia project.
			if (IsWPFProject(projectFile))
			{
				information.IsNamedWPFProject = true;
			}

			if (IsAvaloniaProject(projectFile))
			{
				information.IsNamedAvaloniaProject = true;
			}

			if (IsXamarinProject(projectFile))
			{
				information.IsNamedXamarinProject = true;
			}

			// File and folder names are matched ignoring case, and only directly inside the
			// project directory.
			if (ContainsFile(projectDirectory, "version.txt", out FileInfo? versionTextFile))
			{
				information.HasVersionFile = true;
				information.VersionFilePath = versionTextFile.FullName;
			}

			if (ContainsFile(projectDirectory, "dependencies.txt", out FileInfo? dependenciesTextFile))
			{
				information.HasDependenciesFile = true;
				information.DependenciesFilePath = dependenciesTextFile.FullName;
			}

			if (ContainsDirectory(projectDirectory, "allgMacroCode", out DirectoryInfo? commongMacroCodeDirectory))
			{
				information.HasCommonMacroCode = true;
				information.CommonMacroCodeDirectoryPath = commongMacroCodeDirectory.FullName;
			}

			if (ContainsDirectory(projectDirectory, "macros", out DirectoryInfo? macrosDirectory))
			{
				information.HasMacros = true;
				information.MacrosDirectoryPath = macrosDirectory.FullName;
			}

			if (ContainsDirectory(projectDirectory, "macrotemplates", out DirectoryInfo? macroTemplatesDirectory))
			{
				information.HasMacroTemplates = true;
				information.MacroTemplatesDirectoryPath = macroTemplatesDirectory.FullName;
			}

			if (ContainsDirectory(projectDirectory, "macroeditorpages", out DirectoryInfo? macroEditorPagesDirectory))
			{
				information.HasMacroEditorPages = true;
				information.HasMacroEditorPagesDirectoryPath = macroEditorPagesDirectory.FullName;
			}

			if (ContainsDirectory(projectDirectory, "images", out DirectoryInfo? imagesDirectory))
			{
				information.HasImages = true;
				information.ImagesDirectoryPath = imagesDirectory.FullName;
			}

			if (ContainsDirectory(projectDirectory, "xamls", out DirectoryInfo? xamlDirectory))
			{
				information.HasXamlFiles = true;
				information.XamlDirectoryPath = xamlDirectory.FullName;
			}

			if (ContainsDirectory(projectDirectory, "xamlstyles", out DirectoryInfo? xamlStyleDirectory))
			{
				information.HasXamlStylesFiles = true;
				information.XamlStyleDirectoryPath = xamlStyleDirectory.FullName;
			}

			if (ContainsDirectory(projectDirectory, "projecthelper", out DirectoryInfo? projectHelpersDirectory))
			{
				information.HasProjectHelpers = true;
				information.ProjectHelpersDirectoryPath = projectHelpersDirectory.FullName;
			}

			// Stray files are any root files other than the project file, version.txt and
			// dependencies.txt. Their full paths are recorded.
			if (ContainsUnexpectedFiles(projectDirectory, out List<FileInfo>? unexpectedFiles))
			{
				information.HasUnexpectedFilesInProjectRoot = true;
				information.UnexpectedFilesInProjectRoot.AddRange(unexpectedFiles.Select(x => x.FullName));
			}

			// References come straight from the project file service. They are added even when the
			// list is empty.
			IEnumerable<ProjectReferenceInfo> foundProjectReferences = GetProjectReferences(projectFile);
			information.ProjectReferences.AddRange(foundProjectReferences);

			return information != null;
		}

		private IEnumerable<ProjectReferenceInfo> GetProjectReferences(FileInfo projectFile)
		{
			return _ProjectFileService.FindProjectReferences(projectFile);
		}

		private static bool ContainsFile(DirectoryInfo packageProject, string name, [NotNullWhen(true)] out FileInfo? resultPath)
		{
			resultPath = null;
			if (!packageProject.Exists) return false;

			FileInfo[] files = packageProject.GetFiles();
			// If several entries match ignoring case, the first one in the listing wins.
			resultPath = files.FirstOrDefault(x => x.Name.Equals(name, StringComparison.InvariantCultureIgnoreCase));
			return resultPath != null;
		}

		private static bool ContainsDirectory(DirectoryInfo packageProject, string name, [NotNullWhen(true)] out DirectoryInfo? resultPath)
		{
			resultPath = null;
			if (!packageProject.Exists) return false;

			DirectoryInfo[] directories = packageProject.GetDirectories();
			resultPath = directories.FirstOrDefault(x => x.Name.Equals(name, StringComparison.InvariantCultureIgnoreCase));
			return resultPath != null;
		}

		/// <summary>
		/// NotNull tells the compiler the out list is set on every return, including when the
		/// result is false.
		/// </summary>
		private static bool ContainsUnexpectedFiles(DirectoryInfo packageProject, [NotNull] out List<FileInfo>? foundFiles)
		{
			foundFiles = new List<FileInfo>();
			StringComparison comparison = StringComparison.InvariantCultureIgnoreCase;
			FileInfo[] files = packageProject.GetFiles();
			foreach (FileInfo file in files)
			{
				string fileName = file.Name;
				string fileExtension = file.Extension;
				// Both .vbproj and .csproj files count as expected project files, so either kind
				// may sit in the root.
				if (fileExtension.Equals(".vbproj", comparison) ||
				    fileExtension.Equals(".csproj", comparison))
				{
					continue;
				}

				if (fileName.Equals("version.txt", comparison))
				{
					continue;
				}

				if (fileName.Equals("dependencies.txt", comparison))
				{
					continue;
				}

				foundFiles.Add(file);
			}

			return foundFiles.Count > 0;
		}

		private static bool IsAvaloniaProject(FileInfo projectFile) => projectFile.Name.Contains("Avalonia", StringComparison.InvariantCultureIgnoreCase);
		private static bool IsXamarinProject(FileInfo projectFile) => projectFile.Name.Contains("Xamarin", StringComparison.InvariantCultureIgnoreCase);
		private static bool IsWPFProject(FileInfo projectFile) => projectFile.Name.Contains("WPF", StringComparison.InvariantCultureIgnoreCase);
		/// <summary>
		/// A blank or null framework string counts as not Windows.
		/// </summary>
		private static bool IsWindowsFramework(string targetFramework) => !string.IsNullOrWhiteSpace(targetFramework) && targetFramework.Contains("-windows", StringComparison.InvariantCultureIgnoreCase);

		private readonly IProjectFileService _ProjectFileService;
		private readonly IExtendedLogger _Logger;
	}
}
