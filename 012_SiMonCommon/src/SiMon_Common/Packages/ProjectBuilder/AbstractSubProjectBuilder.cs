/*
 * Base class for builders that each produce one kind of package sub-project. It keeps the export
 * container, builder arguments, location manager, template factories and logger passed to its
 * constructor. Its helpers read the package name and root directory from the arguments and pass
 * them to the location manager to get directories, project names and project paths. A subclass
 * names its project type and implements Build. FileCreationEvaluationResult gathers per-item
 * evaluation results into one list of files to create and one list of errors.
 */
using System;
using System.Collections.Generic;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.FileBuilder;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.ProjectBuilder
{
    /// <summary>
    /// A subclass must return a value from ProjectType, because the parameterless GetProjectPath
    /// uses it to find the project directory.
    /// </summary>
    public abstract class AbstractSubProjectBuilder : IPackageSubProjectBuilder
    {
        protected readonly PackageExportContainer _Container;
        protected readonly ProjectBuilderArguments _Options;
        protected readonly IPackageProjectLocationManager _ContentLocator;
        protected readonly ITemplateEvaluatorFactory _TemplateEvaluatorFactory;
        protected readonly ITemplateFileBuilderFactory _TemplateFileBuilderFactory;
        protected readonly IExtendedLogger _Logger;

        public abstract PackageProjectType ProjectType { get; }
        public abstract ProjectBuilderResult Build();

        /// <summary>
        /// Empty starting sequences for Build, which concatenates the results of each step onto them.
        /// </summary>
        protected static IEnumerable<FileToCreate> EmptyContent => Enumerable.Empty<FileToCreate>();
        protected static IEnumerable<Error<ErrorData>> EmptyErrors => Enumerable.Empty<Error<ErrorData>>();

        protected AbstractSubProjectBuilder(PackageExportContainer container,
                                         ProjectBuilderArguments options,
                                         IPackageProjectLocationManager contentLocator,
                                         ITemplateEvaluatorFactory templateEvaluatorFactory,
                                         ITemplateFileBuilderFactory templateFileBuilderFactory,
                                         IExtendedLogger logger)
        {
            _Container = container;
            _Options = options;
            _ContentLocator = contentLocator;
            _TemplateEvaluatorFactory = templateEvaluatorFactory;
            _TemplateFileBuilderFactory = templateFileBuilderFactory;
            _Logger = logger;
        }

        /// <summary>
        /// This always uses SimonRootDirectory as the base, even when
        /// UseTargetLocationToCreateProject is set. GetRootPath, by contrast, switches to
        /// TargetLocation in that case.
        /// </summary>
        protected string GetPathRelativeToSimonRoot(string sourcePath)
        {
            var simonRoot = _Options.SimonRootDirectory;
            return _ContentLocator.GetPathRelativeToSimonRoot(sourcePath, simonRoot);
        }

        /// <summary>
        /// Each call goes back to the factory with the same options, so the factory decides whether
        /// evaluators are shared or new.
        /// </summary>
        protected ITemplateEvaluator GetTemplateEvaluator() =>
            _TemplateEvaluatorFactory.Create(_Options);

        /// <summary>
        /// Builds a log label such as "Header (" followed by the enum value's name and ")".
        /// Interpolating an enum gives its name, or its number if the value is not a defined
        /// member.
        /// </summary>
        protected static string GetLoggingIdentifier(string itemIdentifier, PackageContentType contentType) =>
            $"{itemIdentifier} ({contentType})";

        /// <summary>
        /// Resolves the content directory under SimonRootDirectory, not under GetRootPath, so the
        /// target location option has no effect here.
        /// </summary>
        protected string GetDirectoryForContentType(PackageContentType contentType)
        {
            var packageName = _Options.PackageName;
            var rootPath = _Options.SimonRootDirectory;

            return _ContentLocator.GetPackageContentDirectory(rootPath, contentType, packageName, 2);
        }

        /// <summary>
        /// Same inputs as GetDirectoryForContentType, but the location manager returns the path
        /// relative to the project root.
        /// </summary>
        protected string GetRelativeDirectoryForContentType(PackageContentType contentType)
        {
            var packageName = _Options.PackageName;
            var rootPath = _Options.SimonRootDirectory;

            return _ContentLocator.GetRelativeContentPathFromProjectRoot(rootPath, contentType, packageName, 2);
        }

        protected string GetProjectName(PackageContentType contentType)
        {
            var packageName = _Options.PackageName;
            return _ContentLocator.GetProjectName(contentType, packageName, 2);
        }

        protected string GetSafeFileName(string name)
        {
            return name;
        }

        /// <summary>
        /// Wraps the two-argument overload with this builder's ProjectType. It throws
        /// InvalidOperationException when the locator returns null, so callers always get a
        /// non-null path.
        /// </summary>
        protected string GetProjectPath()
        {
            var packageProjectType = ProjectType;
            var packageName = _Options.PackageName;
            var projectPath = GetProjectPath(packageProjectType, packageName);

            if (projectPath is null)
                throw new InvalidOperationException($"Failed to evaluate target location for package {packageName} {packageProjectType}");

            return projectPath;
        }

        /// <summary>
        /// Lets a builder ask for another project type's directory. The root comes from
        /// GetRootPath, and a null result from the locator is returned unchanged.
        /// </summary>
        protected string GetProjectPath(PackageProjectType packageProjectType, string packageName)
        {
            var rootPath = GetRootPath();

            return _ContentLocator.GetProjectDirectory(rootPath, packageProjectType, packageName, 2);
        }

        /// <summary>
        /// Defaults to SimonRootDirectory. When UseTargetLocationToCreateProject is true,
        /// TargetLocation replaces it, and a null TargetLocation throws, so that option must be set
        /// before any path lookup.
        /// </summary>
        protected string GetRootPath()
        {
            var rootPath = _Options.SimonRootDirectory;
            if (_Options.UseTargetLocationToCreateProject)
            {
                rootPath = _Options.TargetLocation ?? throw new InvalidOperationException("Target location was not set");
            }
            return rootPath;
        }

        /// <summary>
        /// Accumulates successes in FilesToCreate and failures in Errors, keeping the order in
        /// which results are added. Neither list is cleared, so one instance collects every step of
        /// a build.
        /// </summary>
        protected class FileCreationEvaluationResult
        {
            public List<FileToCreate> FilesToCreate { get; } = [];
            public List<Error<ErrorData>> Errors { get; } = [];

            /// <summary>
            /// With zero arguments this does nothing. Otherwise each result goes through the
            /// single-result overload in array order.
            /// </summary>
            public void Add(params ProjectContentEvaluationResult[] fileBuilderResults)
            {
                foreach (var fileBuilderResult in fileBuilderResults)
                    Add(fileBuilderResult);
            }
            public void Add(ProjectContentEvaluationResult fileBuilderResult)
            {
                // Switch runs the first delegate for a single file and the second for an error.
                // Exactly one of the two lists grows by one.
                fileBuilderResult.Switch(
                    FilesToCreate.Add,
                    Errors.Add);
            }
            /// <summary>
            /// Array form of the multi-file overload. Each element is added in order.
            /// </summary>
            public void Add(params ProjectContentEvaluationResults[] fileBuilderResults)
            {
                foreach (var fileBuilderResult in fileBuilderResults)
                    Add(fileBuilderResult);
            }
            public void Add(ProjectContentEvaluationResults fileBuilderResults)
            {
                // A successful result carries several files, so AddRange appends them all. A
                // failure appends one error.
                fileBuilderResults.Switch(
                    FilesToCreate.AddRange,
                    Errors.Add);
            }
            /// <summary>
            /// Merges another accumulator's files and errors after this one's existing entries. The
            /// other instance is left unchanged.
            /// </summary>
            public void Add(FileCreationEvaluationResult other)
            {
                FilesToCreate.AddRange(other.FilesToCreate);
                Errors.AddRange(other.Errors);
            }
        }
    }
}
