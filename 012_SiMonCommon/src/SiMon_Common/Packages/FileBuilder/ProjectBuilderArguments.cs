using System;
using System.Collections.Generic;
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Utility;
using System.Threading;

namespace SiMon_Common.Packages.FileBuilder;
/// <summary>
/// Input for building a package's projects. PackageName and SimonRootDirectory are required at
/// initialization. Every other property has a default, and progress is traced unless a provider is
/// supplied.
/// </summary>
public class ProjectBuilderArguments
{
    /// <summary>
    /// Represents the name of the package, for which its projects are to be built
    /// </summary>
    public required string PackageName { get; set; }
    /// <inheritdoc cref="ArgumentsBuilderArguments.SimonRootDirectory"/>
    public required string SimonRootDirectory { get; set; }
    /// <summary>
    /// Indicates the directory, in which the project should be created in addition,
    /// if <see cref="UseTargetLocationToCreateProject"/>  is <c>true</c>.
    /// </summary>
    public string TargetLocation { get; set; } = string.Empty;
    /// <inheritdoc cref="ArgumentsBuilderArguments.SelectedProjectTypes"/>
    public List<PackageProjectType> SelectedProjectTypes { get; } = new();
    /// <summary>
    /// Determines if the command should overwrite existing files
    /// or skip files that already exist. Default is <c>true</c>.
    /// </summary>
    public bool OverwriteExistingFiles { get; set; } = true;
    /// <summary>
    /// Determines whether the command should immediately return the <see cref="ProjectBuilderResult"/>,
    /// once the first conflict arises.<br/>
    /// A conflict occurs if a file with the same path already exists in the build location.<br/>
    /// Default is <c>false</c>.
    /// </summary>
    public bool StopOnFirstConflict { get; set; } = false;

    /// <inheritdoc cref="ArgumentsBuilderArguments.Token"/>
    public CancellationToken Token { get; set; } = CancellationToken.None;

    /// <summary>
    /// Indicates, that an additional project-directory should be used.<br/>
    /// If enabled, the project location <see cref="TargetLocation"/> is used to create the project.
    /// </summary>
    /// <inheritdoc cref="ArgumentsBuilderArguments.CreateProjectDirectories"/>
    public bool UseTargetLocationToCreateProject { get; set; }

    /// <summary>
    /// Indicates whether the process is a "dry run".<br/>
    /// A successful build simply returns the resulting files which the process would create.
    /// </summary>
    public bool DryRun { get; set; }

    /// <inheritdoc cref="ArgumentsBuilderArguments.ProjectReferences"/>
    public Dictionary<PackageProjectType,List<ProjectReferenceInfo>> ProjectReferences { get; } = new Dictionary<PackageProjectType, List<ProjectReferenceInfo>>();

    /// <summary>
    /// Represents a provider for progress reporting.
    /// </summary>
    public IProgress<clsDateString> Progress { get; set; } = new TracingProgress();
}
