/*
 * Runs the package export. It finds the package source directories, and for each selected one
 * reads its version and dependency files, writes its content into a staging directory, fills in
 * the markdown content and writes info.json there. It then archives the staging directory into the
 * target path and deletes it. Each step returns a success flag; the first failure ends that
 * package, and in CreateAllPackages the whole run. Writing files per content type is left to the
 * content writer, paths to the content locator, and diagram arrows to the dependency tracker.
 */
using OneOf.Types;
using Newtonsoft.Json;
using SiMon_Classes;
using SiMon_Common.ReturnValues;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.Utility;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Contracts = SiMon_Common.Packages.Contracts;

namespace SiMon_Common.Packages.PackageFiles
{

    public class PackageFileCreator : Contracts.IPackageFileCreator
    {
        private readonly Contracts.IExportToPackageFileContentLocator _ContentPathLocator;
        private readonly Contracts.IPackageFileContentWriter _FileContentHandler;
        private readonly Contracts.IVersionFileParser _VersionFileParser;
        private readonly Contracts.IDependencyTracker _DependencyTracker;
        private readonly ExportToPackageFileSettings _Settings;
        private readonly IExtendedLogger _Logger;
        private readonly IPackageFileArchiver _PackageFileArchiver;

        public PackageFileCreator(
            Contracts.IExportToPackageFileContentLocator contentPathLocator,
            Contracts.IPackageFileContentWriter fileContentHandler,
            Contracts.IVersionFileParser versionFileParser,
            Contracts.IPackageFileArchiver packageFileArchiver,
            ExportToPackageFileSettings settings, IExtendedLogger logger,
            Contracts.IDependencyTracker dependencyTracker)
        {
            _ContentPathLocator = contentPathLocator;
            _FileContentHandler = fileContentHandler;
            _VersionFileParser = versionFileParser;
            _Settings = settings;
            _Logger = logger;
            _DependencyTracker = dependencyTracker;
            _PackageFileArchiver = packageFileArchiver;
        }

        public bool CreateAllPackages()
        {
            var packageInfos = FindPackageDirectories();

            foreach (var packageInfo in packageInfos)
            {
                // An empty selection builds every package; otherwise package names are compared
                // without regard to case.
                if (!ShouldBuildPackage(packageInfo)) continue;

                _Logger.LogInfo("Creating package " + packageInfo.Name);

                var createPackageSuccess = CreateSinglePackage(packageInfo);
                if (!createPackageSuccess)
                {
                    // Packages after a failed one are not attempted, and those already built keep
                    // their archives.
                    _Logger.LogError("Failed to create package " + packageInfo.Name + ", stopping ..");
                    return false;
                }

                _Logger.LogInfo(new string('=', 50));
                _Logger.LogInfo("");
            }

            return true;
        }

        public bool CreatePackage(PackageInformation packageInfo)
        {
            // Builds the given package directly, without the selection filter.
            _Logger.LogInfo("Creating package " + packageInfo.Name);

            return CreateSinglePackage(packageInfo);
        }

        public PackageInformation CreatePackageInfoFromDirectory(DirectoryInfo directory)
        {
            var name = directory.Name;
            return new PackageInformation(name, directory);
        }

        private bool ShouldBuildPackage(PackageInformation packageInfo)
        {
            if(_Settings.BuildSelectedPackages.Count == 0) return true;

            return _Settings.BuildSelectedPackages.Any(x
                => x.Equals(packageInfo.Name, StringComparison.InvariantCultureIgnoreCase)
            );
        }

        private bool CreateSinglePackage(PackageInformation packageInfo)
        {
            var name = packageInfo.Name;

            var contentPath = packageInfo.ContentDirectory;
            var paketInfo = packageInfo.Description;

            // The null checks fail the package without writing a log entry here. Version
            // evaluation has to run before dependency evaluation, because it sets PaketName, which
            // is the name the dependency tracker records.
            if(paketInfo == null) return false;
            if(contentPath == null) return false;

            // get header information (version etc,), if present
            EvaluateVersionNumber(paketInfo, contentPath);

            //  get dependency information
            EvaluatePackageDependencies(paketInfo, contentPath);

            // create package directory
            var targetDirectorySuccess = CreateTemporaryDirectory(packageInfo);
            if (!targetDirectorySuccess)
            {
                _Logger.LogError("Failed to create temporary directory for package " + name + ", stopping ..");

                return false;
            }

            // Content is written before the markdown step because that step reads the written
            // files back from the staging directory.
            var preparePackageSuccess = PreparePackageContent(packageInfo);
            if (!preparePackageSuccess)
            {
                _Logger.LogError("Failed to prepare package " + name + ", stopping ..");

                return false;
            }

            var addMarkdownSuccess = AddMarkdownContentToPackageInfo(packageInfo);
            if (!addMarkdownSuccess)
            {
                _Logger.LogError("Failed to add markdown files for " + name + ", stopping ..");

                return false;
            }

            // info.json is written into the staging directory before archiving, so it becomes part
            // of the archive.
            var writePaketInfoSuccess = WritePackageDescription(packageInfo);
            if (!writePaketInfoSuccess)
            {
                _Logger.LogError("Failed to write info file for " + name + ", stopping ..");

                return false;
            }

            var archiveSuccess = CreateArchive(packageInfo);
            if (!archiveSuccess)
            {
                _Logger.LogError("Failed to create archive for " + name + ", stopping ..");

                return false;
            }

            // Cleanup runs last; if any earlier step fails, the staging directory is left in
            // place.
            var cleanUpTempSuccess = CleanUpTemporaryFiles(packageInfo);
            if (!cleanUpTempSuccess)
            {
                _Logger.LogError("Failed to clean up temp files for " + name + ", stopping ..");

                return false;
            }

            // This is the same file name that CreateArchive uses for the archive in the target
            // path.
            var createInfo = packageInfo.GetFileName();
            var contentInfo = packageInfo.Description.GetShortContentInfo();

            _Logger.LogInfo("Created package " + createInfo);
            _Logger.LogInfo("Content summary:" + Environment.NewLine + contentInfo);

            return true;
        }

        private bool CreateTemporaryDirectory(PackageInformation packageInfo)
        {
            var name = packageInfo.Name;

            // The locator decides where the package is staged; a null path fails this step.
            var targetPath = _ContentPathLocator.GetPackageTargetPath(name);
            if (targetPath is null) return false;

            try
            {
                // CreateDirectory also succeeds when the directory already exists, so files from
                // an earlier kept run can remain in it.
                Directory.CreateDirectory(targetPath);
            }
            catch (Exception ex)
            {
                _Logger.LogError($"Failed to create temporary directory: {targetPath}, reason: {ex}");

                return false;
            }

            return true;
        }

        private bool CleanUpTemporaryFiles(PackageInformation packageInfo)
        {
            // With KeepTemporaryFiles set, the staging directory stays and the step still
            // succeeds.
            if (_Settings.KeepTemporaryFiles) return true;

            var name = packageInfo.Name;

            var targetPath = _ContentPathLocator.GetPackageTargetPath(name);
            if (targetPath is null) return false;

            try
            {
                // Deletes the staging directory recursively, including info.json and all written
                // content.
                Directory.Delete(targetPath, true);
            }
            catch (Exception ex)
            {
                _Logger.LogError($"Failed to delete temporary files: {ex}");

                return false;
            }

            return true;
        }

        private IEnumerable<PackageInformation> FindPackageDirectories()
        {
            var packageDirectories = _ContentPathLocator.GetMainPackageDirectories();

            // Only a directory named exactly _template is skipped; the comparison is
            // case-sensitive.
            var allPackageDir = packageDirectories
                .Where(x => !x.Name.Equals("_template"))
                .ToList();

            _Logger.LogInfo($"Found {allPackageDir.Count} package(s)");

            // The PackageInformation objects are created lazily, as CreateAllPackages enumerates
            // them.
            return allPackageDir.Select(x => CreatePackageInfoFromDirectory(x));
        }

        private void EvaluateVersionNumber(clsPaketBeschreibung packageInfo, DirectoryInfo packageDirectory)
        {
            var dirName = packageDirectory.Name;

            // Without version.txt the version is left as it was; a file that fails to parse sets
            // it to nn. The name and creation date are set in both cases.
            var fileName = Path.Combine(packageDirectory.FullName, "version.txt");

            // Parse version.txt into the structured history collection
            if (File.Exists(fileName))
            {
                var lines = File.ReadAllLines(fileName);

                if (_VersionFileParser.TryParse(lines, out var history))
                {
                    // The latest version becomes the package version, and the full history is
                    // mapped into the description's format.
                    packageInfo.Version = history.LatestVersion;
                    packageInfo.VersionHistory.AddRange(VersionHistoryMapper.ToPackageDescriptionType(history));
                }
                else
                {
                    packageInfo.Version = "nn";
                }
            }

            packageInfo.PaketName = dirName;
            // Local time of the export run.
            packageInfo.CreationDate = DateTime.Now;
        }

        private void EvaluatePackageDependencies(clsPaketBeschreibung packageInfo, DirectoryInfo packageDirectory)
        {
            // Without a readable dependency file, the package gets no dependencies and no diagram
            // arrows.
            if (!PackageDependenciesReader.TryReadFromPackageDirectory(packageDirectory, out var packageDependencies))
                return;

            foreach (var packageDependency in packageDependencies)
            {
                // add dependencies to package
                packageInfo.dependencies.Add(packageDependency);

                // add dependencies for graph creation
                _DependencyTracker.AddPackageDependency(packageInfo.PaketName, packageDependency.package);
            }
        }

        private bool PreparePackageContent(PackageInformation packageInfo)
        {
            // Content types are prepared one after another, and the first failure stops the rest.
            var preparePackages = ExportInformationItems.AsDictionary();

            foreach (var (type, exportInfo) in preparePackages)
            {
                var prepareSuccess = PreparePackageContent(packageInfo, exportInfo);
                if (!prepareSuccess) return false;
            }

            return true;
        }

        private bool PreparePackageContent(PackageInformation packageInfo,
            PackageContentExportInformation exportInfo)
        {
            var packageName = packageInfo.Name;

            var sourcePath = _ContentPathLocator.GetPackageSourcePath(exportInfo, packageName);
            var targetPath = _ContentPathLocator.GetPackageTargetPathForContent(exportInfo, packageName);

            // A missing or blank source path means the package has none of this content type,
            // which is not an error.
            if (!string.IsNullOrWhiteSpace(sourcePath) && Directory.Exists(sourcePath))
            {
                // Files in subfolders are counted only when SearchRecursively is set.
                if (Directory.GetFiles(sourcePath, "*",
                        exportInfo.SearchRecursively ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly).Length == 0)
                    // An empty source directory is not an error – just skip it so the
                    // package simply contains none of this content type.
                    return true;

                // This is checked only after the source turned out to be non-empty. The emptiness
                // test counts all files, but the copy uses FileFilter, so a directory holding only
                // non-matching files still gets an empty target directory.
                if (string.IsNullOrWhiteSpace(targetPath))
                    return false;

                var targetDir = Directory.CreateDirectory(targetPath);
                if (!targetDir.Exists)
                    return false;

                return CopyPackageContentFiles(sourcePath, targetPath, packageInfo, exportInfo);
            }

            return true;
        }

        private bool CopyPackageContentFiles(string sourcePath, string targetPath, PackageInformation packageInfo,
            PackageContentExportInformation exportInfo)
        {
            var fileFilter = exportInfo.FileFilter;

            // With SearchRecursively set, files from subfolders are written into the one target
            // directory without their subfolder.
            var files = exportInfo.SearchRecursively
                ? Directory.GetFiles(sourcePath, fileFilter, SearchOption.AllDirectories)
                : Directory.GetFiles(sourcePath, fileFilter, SearchOption.TopDirectoryOnly);

            // Sorting by name fixes the order in which entries are added to the description.
            IEnumerable<FileInfo> fileInfos = files
                .Select(x => new FileInfo(x))
                // not copying any hidden files, e.g. .gitignore
                .Where(x => !x.Name.StartsWith('.'))
                .OrderBy(x => x.Name);

            if (!_Settings.IncludeSamples && exportInfo.CanHaveSamples)
            {
                fileInfos = fileInfos.Where(x => !exportInfo.IsSampleItem(x));
            }

            foreach (var sourceFile in fileInfos.Select(x => x.FullName))
            {
                // One failed file stops this content type, and through the callers the whole
                // package.
                var success = _FileContentHandler.WriteFileContent(sourceFile, targetPath, packageInfo, exportInfo);
                if (!success) return false;
            }

            return true;
        }

        private bool AddMarkdownContentToPackageInfo(PackageInformation packageInfo)
        {
            // result starts as true and is cleared by any missing file, while the loop still fills
            // in the remaining entries.
            var result = true;

            var description = packageInfo.Description;

            // no markdown content at all
            if (description.MarkdownEntries.Count == 0)
                return true;

            var packageName = packageInfo.Name;

            var markdownExportInfo = ExportInformationItems.ForMarkdownFiles();

            // Markdown files are read from the staging target, not from the source directory. The
            // writer saves each non-image file under its extension-less name and stores that same
            // name in sname, so combining the target path with sname finds the written file.
            var sourcePath =_ContentPathLocator.GetPackageTargetPathForContent(markdownExportInfo, packageName);
            if (string.IsNullOrWhiteSpace(sourcePath))
                return false;

            foreach (var entry in description.MarkdownEntries)
            {
                var fileName = entry.sname;

                var filePath = Path.Combine(sourcePath, fileName);

                if (!File.Exists(filePath))
                {
                    result = false;
                    continue;
                }

                var content = File.ReadAllText(filePath);

                entry.Content = content;
                // Files whose names start with an underscore stay in the package but are hidden
                // from the user; for example, _notes is not visible.
                entry.IsVisibleToUser = !fileName.StartsWith('_');
            }

            return result;
        }

        private bool WritePackageDescription(PackageInformation packageInfo)
        {
            var name = packageInfo.Name;
            var paketInfo = packageInfo.Description;

            var targetPath = _ContentPathLocator.GetPackageTargetPath(name);
            if(targetPath is null) return false;

            var infoFile = Path.Combine(targetPath, "info.json");

            try
            {
                // The description is serialized with Newtonsoft.Json as indented JSON. Any
                // serialization or write exception is logged and reported as a failure.
                var paketInfoString = JsonConvert.SerializeObject(paketInfo, Formatting.Indented);
                File.WriteAllText(infoFile, paketInfoString);

                return true;
            }
            catch (Exception ex)
            {
                _Logger.LogError($"Failed to write package description: {ex}");
                return false;
            }
        }

        private bool CreateArchive(PackageInformation packageInfo)
        {
            // A disabled archive step still counts as success, so cleanup follows and no archive
            // is produced.
            if (!_Settings.CreateArchive)
            {
                _Logger.LogError("Create archive was set to false, skipping..");

                return true;
            }

            var name = packageInfo.Name;
            var archiveFilename = packageInfo.GetFileName();

            var sourcePath = _ContentPathLocator.GetPackageTargetPath(name);
            if (string.IsNullOrWhiteSpace(sourcePath)) return false;

            var targetPath = _Settings.TargetPath;

            var archiveFilePath = Path.Combine(targetPath, archiveFilename);
            // An archive of the same name from an earlier run is deleted first, so the archiver
            // never finds an existing file at that path.
            if (File.Exists(archiveFilePath))
                File.Delete(archiveFilePath);

            var result = _PackageFileArchiver.CreateArchive(sourcePath, targetPath, packageInfo);

            // The archiver returns a success-or-failure union, and only which branch was taken
            // matters here.
            return result.Match(
                success => true,
                failure => false);
        }
    }
}
