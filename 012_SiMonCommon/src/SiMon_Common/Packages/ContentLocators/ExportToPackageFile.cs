/*
 * Resolves where a package export reads from and writes to. The constructor finds the root
 * directory once: it walks up from the settings' source path through the root evaluator, and it
 * throws if the file system handler does not confirm that directory exists. Each later source-path
 * query reuses that cached root, together with the settings' path version, and delegates to the
 * project location manager. Target paths are built only from the settings' target path, the
 * package name and, for content, the content's directory name.
 */
using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;
using System;
using System.Collections.Generic;
using System.IO;

namespace SiMon_Common.Packages.ContentLocators;

public class ExportToPackageFile : IExportToPackageFileContentLocator
{
    private readonly ExportToPackageFileSettings _Settings;
    private readonly IPackageFileSystemHandler _FileSystemHandler;
    private readonly ISimonRootEvaluator _RootEvaluator;
    private readonly IPackageProjectLocationManager _PackageProjectPathLocator;
    private readonly IExtendedLogger _Logger;
    private readonly string _SimonRootPath;


    public ExportToPackageFile(
        ExportToPackageFileSettings settings,
        IPackageFileSystemHandler fileSystemHandler,
        IExtendedLogger logger,
        ISimonRootEvaluator rootEvaluator,
        IPackageProjectLocationManager packageProjectPathLocator)
    {
        _Settings = settings;
        _FileSystemHandler = fileSystemHandler;
        _Logger = logger;
        _PackageProjectPathLocator = packageProjectPathLocator;
        _RootEvaluator = rootEvaluator;
        // This runs last because EvaluateSimonRoot reads _Settings, _RootEvaluator and
        // _FileSystemHandler; moved above their assignments, it would read fields that are not set
        // yet.
        _SimonRootPath = EvaluateSimonRoot();
    }

    private string EvaluateSimonRoot()
    {
        var sourcePath = _Settings.SourcePath;
        var currentDirectory = new DirectoryInfo(sourcePath);
        var simonRootDir = _RootEvaluator.FindSimonRootDirectory(currentDirectory);

        // A failed check ends construction with an exception, so no instance exists without a root
        // path.
        if (!_FileSystemHandler.Exists(simonRootDir, "simon root"))
        {
            throw new InvalidOperationException("Simon root path was not found");
        }

        return simonRootDir.FullName;
    }

    public IEnumerable<DirectoryInfo> GetMainPackageDirectories()
    {
        var rootPath = _SimonRootPath;
        var version = _Settings.SimonPathVersion;
        return _PackageProjectPathLocator.GetMainPackageDirectories(rootPath, version);
    }

    public string GetPackageSourcePath(PackageContentType contentType, string packageName)
    {
        var rootPath = _SimonRootPath;
        var version = _Settings.SimonPathVersion;

        return _PackageProjectPathLocator.GetPackageContentDirectory(rootPath, contentType, packageName, version);
    }

    public string GetPackageSourcePath(PackageContentExportInformation contentInfo, string packageName)
    {
        var rootPath = _SimonRootPath;
        var version = _Settings.SimonPathVersion;

        return _PackageProjectPathLocator.GetPackageContentDirectory(rootPath, contentInfo, packageName, version);
    }

    public string GetPackageTargetPath(string packageName)
    {
        string exportPath = _Settings.TargetPath;

        return Path.Combine(exportPath, packageName);
    }

    public string GetPackageTargetPathForContent(PackageContentExportInformation contentInfo, string packageName)
    {
        string relativeContentDir = contentInfo.DirectoryName;
        string exportPath = _Settings.TargetPath;

        // Example: TargetPath "C:\out", package "Pkg" and DirectoryName "Images" give
        // "C:\out\Pkg\Images". Path.Combine drops earlier parts when a later part is rooted.
        return Path.Combine(exportPath, packageName, relativeContentDir);
    }
}
