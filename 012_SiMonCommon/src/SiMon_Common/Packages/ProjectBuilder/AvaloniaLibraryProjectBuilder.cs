/*
 * Generates the files of an Avalonia library project for one package: a project file, style and
 * resource dictionaries, a merged Styles and a merged Resources dictionary, and a view plus
 * code-behind for each XAML schema in the export container. Build runs the steps in a fixed order
 * because later steps use references built from earlier outputs. The file names of the individual
 * dictionaries become entries in the merged dictionaries, and the references to the merged
 * dictionaries go to every user control. Each step gets a typed template builder from the factory,
 * fills it and passes the result to the template evaluator. Failures come back as error values
 * rather than exceptions, and Build collects every step's files and errors into one
 * ProjectBuilderResult.
 */
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Exceptions;
using SiMon_Common.Extensions;
using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.FileBuilder;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.ProjectBuilder;
using SiMon_Common.ReturnValues;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace SiMon_Common.Packages.ProjectBuilder
{
    /// <summary>
    /// Keeps no state of its own; everything it reads comes from the base-class fields _Container,
    /// _Options, _ContentLocator and _TemplateFileBuilderFactory, which the constructor passes to
    /// the base class.
    /// </summary>
    public class AvaloniaLibraryProjectBuilder : AbstractSubProjectBuilder
    {
        public override PackageProjectType ProjectType => PackageProjectType.Avalonia;

        public AvaloniaLibraryProjectBuilder(PackageExportContainer container,
                                             ProjectBuilderArguments options,
                                             IPackageProjectLocationManager contentLocator,
                                             ITemplateEvaluatorFactory templateEvaluatorFactory,
                                             ITemplateFileBuilderFactory templateFileBuilderFactory,
                                             IExtendedLogger logger)
                                             : base(container, options, contentLocator, templateEvaluatorFactory, templateFileBuilderFactory, logger) { }


        /// <summary>
        /// The order matters: the reference lists are built from the FileToCreate names of the step
        /// before them, so moving a merged step above its source step would leave the merged
        /// dictionary without entries.
        /// </summary>
        public override ProjectBuilderResult Build()
        {

            var projectFile = EvaluateProjectFile();

            var styles = EvaluateStyles();
            var styleReferences = BuildStyleReferences(styles);

            var resources = EvaluateResources();
            var resourceReferences = BuildResourceReferences(resources);

            // The merged dictionaries receive references to the individual style or resource
            // files, one per file gathered above, including the default file that is added when
            // the container supplies none.
            var mergedStyles = EvaluateMergedStyles(styles, styleReferences);
            var mergedStylesReferences = BuildMergedStylesReferences(mergedStyles);
            var mergedResources = EvaluateMergedResources(resources, resourceReferences);
            var mergedResourcesReferences = BuildMergedResourceReferences(mergedResources);

            // User controls get references only to the merged Styles and Resources dictionaries,
            // never to each individual dictionary.
            var schemas = EvaluateSchemas(mergedStylesReferences, mergedResourcesReferences);

            // Despite its name, this collects the generated files of every step except the project
            // file; the LINQ chain is deferred, so nothing is enumerated here.
            var errors = Enumerable.Empty<FileToCreate>()
                .Concat(resources.FilesToCreate)
                .Concat(mergedResources.FilesToCreate)
                .Concat(styles.FilesToCreate)
                .Concat(mergedStyles.FilesToCreate)
                .Concat(schemas.FilesToCreate);

            var filesToCreate = errors.Any()
               ? errors.Concat(projectFile.FilesToCreate)
               : Array.Empty<FileToCreate>();

            // Errors are collected from all six steps, including the project file, so any failure
            // in any step reaches the caller.
            var allErrors = Enumerable.Empty<Error<ErrorData>>()
                .Concat(projectFile.Errors)
                .Concat(resources.Errors)
                .Concat(mergedResources.Errors)
                .Concat(styles.Errors)
                .Concat(mergedStyles.Errors)
                .Concat(schemas.Errors);

            var projectPath = GetProjectPath();

             return new ProjectBuilderResult(projectPath, filesToCreate, allErrors);

        }

        /// <summary>
        /// Wraps the single project-file evaluation in a FileCreationEvaluationResult so Build can
        /// read FilesToCreate and Errors from it just as from the other steps.
        /// </summary>
        private FileCreationEvaluationResult EvaluateProjectFile()
        {

            var items = new FileCreationEvaluationResult();

            items.Add(EvaluateProjectFileContent());

            return items;

        }

        /// <summary>
        /// These four wrappers differ only in the content type, which selects both the relative
        /// directory and the project name that go into each reference.
        /// </summary>
        private IEnumerable<ResourceReference> BuildStyleReferences(FileCreationEvaluationResult items) => BuildResourceReferences(items, PackageContentType.AvaloniaStyle);
        private IEnumerable<ResourceReference> BuildResourceReferences(FileCreationEvaluationResult items) => BuildResourceReferences(items, PackageContentType.AvaloniaResource);
        private IEnumerable<ResourceReference> BuildMergedResourceReferences(FileCreationEvaluationResult items) => BuildResourceReferences(items, PackageContentType.AvaloniaMergedResources);

        private IEnumerable<ResourceReference> BuildMergedStylesReferences(FileCreationEvaluationResult items) => BuildResourceReferences(items, PackageContentType.AvaloniaMergedStyles);

        /// <summary>
        /// Yields one reference per gathered file and none for errors: the file name is joined to
        /// the content type's relative directory and paired with that content type's project name.
        /// </summary>
        private IEnumerable<ResourceReference> BuildResourceReferences(FileCreationEvaluationResult items, PackageContentType contentType)
        {

            var fileNames = GetResourceFileNamesWithExtension(items);
            var relativeDirectoryPathForItems = GetRelativeDirectoryForContentType(contentType);
            var paths = fileNames.Select(x => Path.Combine(relativeDirectoryPathForItems, x)
                .ReplacePathSeparators("/", "\\")); // XAML path separator is always "/"

            var packageName = GetProjectName(contentType);

            return paths.Select(x => new ResourceReference(packageName, x));

        }

        /// <summary>
        /// Entries whose content is null, empty or whitespace are skipped rather than turned into
        /// empty dictionaries.
        /// </summary>
        private FileCreationEvaluationResult EvaluateStyles()
        {

            var items = new FileCreationEvaluationResult();

            foreach (var(key, value) in _Container.AvaloniaStylesFiles)
            {
                if (string.IsNullOrWhiteSpace(value))
                    continue;

                var result = EvaluateStyle(key, value);

                items.Add(result);

            }

            // When no file was gathered, a default style dictionary with empty content is
            // evaluated so the merged Styles file always has an entry to point at; for package
            // "Charts" it is named "ChartsGlobalStyles".
            if (items.FilesToCreate.Count == 0)
            {

                var packageName = _Options.PackageName;
                var defaultItemName = $"{packageName}GlobalStyles";
                var result = EvaluateStyle(defaultItemName, string.Empty);
                items.Add(result);

            }

            return items;

        }

        /// <summary>
        /// Follows the same pattern as EvaluateStyles: blank entries are skipped, and if no file
        /// was gathered, a default "{PackageName}GlobalResources" dictionary with empty content is
        /// evaluated.
        /// </summary>
        private FileCreationEvaluationResult EvaluateResources()
        {

            var items = new FileCreationEvaluationResult();

            foreach (var(key, value) in _Container.AvaloniaResourceFiles)
            {
                if (string.IsNullOrWhiteSpace(value))
                    continue;

                var result = EvaluateResource(key, value);

                items.Add(result);

            }

            if (items.FilesToCreate.Count == 0)
            {

                var packageName = _Options.PackageName;
                var defaultItemName = $"{packageName}GlobalResources";
                var result = EvaluateResource(defaultItemName, string.Empty);
                items.Add(result);

            }

            return items;

        }

        /// <summary>
        /// Produces exactly one merged styles evaluation, wrapped so Build can treat it like the
        /// multi-file steps.
        /// </summary>
        private FileCreationEvaluationResult EvaluateMergedStyles(FileCreationEvaluationResult styleFiles, IEnumerable<ResourceReference> styleReferences)
        {

            var items = new FileCreationEvaluationResult();

            var result = EvaluateMergedStylesFile(styleFiles, styleReferences);

            items.Add(result);

            return items;

        }
        private FileCreationEvaluationResult EvaluateMergedResources(FileCreationEvaluationResult resourceFiles, IEnumerable<ResourceReference> resourceReferences)
        {

            var items = new FileCreationEvaluationResult();

            var result = EvaluateMergedResourcesFile(resourceFiles, resourceReferences);

            items.Add(result);

            return items;

        }

        /// <summary>
        /// One evaluation per schema, each adding either a view and code-behind pair or an error; a
        /// container with no schemas yields an empty result.
        /// </summary>
        private FileCreationEvaluationResult EvaluateSchemas(IEnumerable<ResourceReference> styleReferences, IEnumerable<ResourceReference> resourceReferences)
        {

            var items = new FileCreationEvaluationResult();

            foreach (var (schema, itemOptions) in _Container.AvaloniaSchemas)
            {

                var result = EvaluateSchema(schema, itemOptions, styleReferences, resourceReferences);

                items.Add(result);

            }

            return items;

        }

        /// <summary>
        /// The project file gets the package's namespace, the path from the project to the root,
        /// and references to the Avalonia projects of the package's dependencies.
        /// </summary>
        private ProjectContentEvaluationResult EvaluateProjectFileContent()
        {

            var targetProjectName = _ContentLocator.GetProjectName(PackageContentType.AvaloniaSchema, _Options.PackageName, 2);
            var builder = _TemplateFileBuilderFactory.Get<AvaloniaLibraryProjectFile>();

            // A missing builder becomes an error value, so the project file is absent but Build
            // still completes.
            if (builder is null)
                return $"Failed to get template builder for project file".AsError();

            var projectPath = GetProjectPath();
            var relativeToSimon = GetPathRelativeToSimonRoot(projectPath);

            var packageName = _Options.PackageName;
            var packageNamespace = GetNamespaceForPackageName(packageName);

            var referencePaths = BuildRelativeProjectReferences();

            var builderResult = builder.Initialise()
                .SetRootNamespace(packageNamespace)
                .SetPackageName(packageName)
                .SetRelativePathToSimonRoot(relativeToSimon)
                .AddProjectReferences(referencePaths)
                .Build();

            return GetTemplateEvaluator().EvaluateDefaultTemplate(targetProjectName, "project-file", builderResult, PackageProjectType.Avalonia);

        }

        /// <summary>
        /// The supplied code is passed to the resource-dictionary template as is; EvaluateResources
        /// passes an empty string for its default dictionary.
        /// </summary>
        private ProjectContentEvaluationResult EvaluateResource(string itemName, string code)
        {

            const PackageContentType contentType = PackageContentType.AvaloniaResource;
            var loggingId = GetLoggingIdentifier(itemName, contentType);

            var builder = _TemplateFileBuilderFactory.Get<AvaloniaResourceDictionary>();

            if (builder is null)
                return $"Failed to get template builder for {loggingId}".AsError();

            var builderResult = builder.Initialise()
                .SetFileContent(code)
                .Build();

            return GetTemplateEvaluator().EvaluateDefaultTemplate(itemName, contentType, builderResult);

        }

        /// <summary>
        /// Mirrors EvaluateResource but uses the style-dictionary builder and the AvaloniaStyle
        /// content type, which decides where the file goes.
        /// </summary>
        private ProjectContentEvaluationResult EvaluateStyle(string itemName, string code)
        {

            const PackageContentType contentType = PackageContentType.AvaloniaStyle;
            var loggingId = GetLoggingIdentifier(itemName, contentType);

            var builder = _TemplateFileBuilderFactory.Get<AvaloniaStyleDictionary>();

            if (builder is null)
                return $"Failed to get template builder for {loggingId}".AsError();

            var builderResult = builder.Initialise()
                .SetFileContent(code)
                .Build();

            var evaluator = GetTemplateEvaluator();
            return evaluator.EvaluateDefaultTemplate(itemName, contentType, builderResult);

        }

        /// <summary>
        /// The item name is fixed at "Styles", so the project gets exactly one merged styles file,
        /// and its reference is what every user control receives.
        /// </summary>
        private ProjectContentEvaluationResult EvaluateMergedStylesFile(FileCreationEvaluationResult styles, IEnumerable<ResourceReference> styleReferences)
        {

            var itemName = "Styles";

            const PackageContentType contentType = PackageContentType.AvaloniaMergedStyles;
            var loggingId = GetLoggingIdentifier(itemName, contentType);

            var builder = _TemplateFileBuilderFactory.Get<AvaloniaMergedStylesDictionary>();

            if (builder is null)
                return $"Failed to get template builder for {loggingId}".AsError();

            // Dependency projects are listed alongside the package's own style files, with "@host"
            // left out by ResolveProjectDependencies.
            var projectDependencyReferences = ResolveProjectDependencies();

            var builderResult = builder.Initialise()
                .SetSimonRootPath(GetRootPath())
                .AddProjectDependencies(projectDependencyReferences)
                .AddGlobalStylesDictionaries(styleReferences)
                .Build();

            var evaluator = GetTemplateEvaluator();
            return evaluator.EvaluateDefaultTemplate(itemName, contentType, builderResult);

        }

        /// <summary>
        /// Counterpart of EvaluateMergedStylesFile with the fixed name "Resources" and the global
        /// resource dictionaries in place of style dictionaries.
        /// </summary>
        private ProjectContentEvaluationResult EvaluateMergedResourcesFile(FileCreationEvaluationResult files, IEnumerable<ResourceReference> resourceReferences)
        {

            var itemName = "Resources";

            const PackageContentType contentType = PackageContentType.AvaloniaMergedResources;
            var loggingId = GetLoggingIdentifier(itemName, contentType);

            var builder = _TemplateFileBuilderFactory.Get<AvaloniaMergedResourcesDictionary>();

            if (builder is null)
                return $"Failed to get template builder for {loggingId}".AsError();

            var projectDependencyReferences = ResolveProjectDependencies();

            var builderResult = builder.Initialise()
                .SetSimonRootPath(GetRootPath())
                .AddProjectDependencies(projectDependencyReferences)
                .AddGlobalResourceDictionaries(resourceReferences)
                .Build();

            var evaluator = GetTemplateEvaluator();
            return evaluator.EvaluateDefaultTemplate(itemName, contentType, builderResult);

        }

        /// <summary>
        /// Lazy: the dependency dictionary is read again on each enumeration, and this is called by
        /// both merged-file steps and by BuildRelativeProjectReferences.
        /// </summary>
        private IEnumerable<ProjectDependency> ResolveProjectDependencies()
            => _Container.Dependencies
                .Where(x => !x.Key.EqualsInvariant("@host"))
                .Select(x => new ProjectDependency(x.Key));

        /// <summary>
        /// Builds csproj references from this package's project to each dependency's Avalonia
        /// project, with paths relative to this package's project directory.
        /// </summary>
        private IEnumerable<RelativeProjectReference> BuildRelativeProjectReferences()
        {

            var projectFileExtension = "csproj";

            var packageName = _Options.PackageName;
            var isAvaloniaPackage = packageName.EndsWithInvariant(".avalonia");

            // A package name ending in ".avalonia" (compared with EndsWithInvariant) is looked up
            // as an Avalonia project; any other name is looked up as a Main project.
            var projectPackageType = isAvaloniaPackage ? PackageProjectType.Avalonia : PackageProjectType.Main;

            var sourceProjectPath = GetProjectPath(projectPackageType, packageName);

            // Without a source project path no relative path can be formed, so the project file
            // gets no dependency references.
            if (string.IsNullOrWhiteSpace(sourceProjectPath))
                return Array.Empty<RelativeProjectReference>();

            var sourceProjectName = _ContentLocator.GetProjectName(PackageContentType.AvaloniaSchema, packageName, 2);
            var sourceProjectFile = sourceProjectName + "." + projectFileExtension;

            var sourceProjectFilePath = Path.Combine(sourceProjectPath, sourceProjectFile);

            (string Absolute, string Relative)? ResolveProjectFilePaths(string targetPackageName, PackageProjectType targetProjectType)
            {

                var targetProjectPath = GetProjectPath(targetProjectType, targetPackageName);

                if (string.IsNullOrWhiteSpace(targetProjectPath))
                    return null;

                var targetProjectName = _ContentLocator.GetProjectName(PackageContentType.AvaloniaSchema, targetPackageName, 2);
                var targetProjectFile = targetProjectName + "." + projectFileExtension;
                var targetProjectFilePath = Path.Combine(targetProjectPath, targetProjectFile);
                // For example, source directory "/r/A" and target file "/r/B/B.csproj" give the
                // relative path "../B/B.csproj".
                var targetProjectRelativePath = Path.GetRelativePath(sourceProjectPath, targetProjectFilePath);

                return (targetProjectFilePath, targetProjectRelativePath);

            }

            // Dependencies whose Avalonia project path comes back blank get null from the local
            // function and are dropped, so they are absent from the project file.
            return ResolveProjectDependencies()
               .Select(x => new
               {
                   PackageName = x.DependencyPackageName,
                   Paths = ResolveProjectFilePaths(x.DependencyPackageName, PackageProjectType.Avalonia)
               })
               .Where(x => x.Paths.HasValue)
               .Select(x => new RelativeProjectReference(x.PackageName, x.Paths.Value.Absolute, x.Paths.Value.Relative));

        }

        /// <summary>
        /// Both templates share one builder result, so the view and its code-behind see the same
        /// namespace, root name and dictionary references.
        /// </summary>
        internal ProjectContentEvaluationResults EvaluateSchema(clsSchemaXAML schema, ExportItemOptions itemOptions, IEnumerable<ResourceReference> styleReferences, IEnumerable<ResourceReference> resourceReferences)
        {

            var schemaName = schema.sName;
            var packageName = _Options.PackageName;

            const PackageContentType contentType = PackageContentType.AvaloniaSchema;
            var loggingId = GetLoggingIdentifier(schemaName, contentType);

            var builder = _TemplateFileBuilderFactory.Get<AvaloniaUserControl>();

            if (builder is null)
                return $"Failed to get template builder for {loggingId} (did you call Builder.Initialise()?)".AsError();
            var packageNamespace = GetNamespaceForPackageName(packageName);

            // itemOptions.DontOverwrite is passed through to the template data, so this schema's
            // own options decide whether an existing file is kept.
            var builderResult = builder.Initialise()
                .SetFileContent(schema.bXAML)
                .SetSafeItemRootName(schema.sName)
                .SetDefaultNamespace(packageNamespace)
                .SetDontOverride(itemOptions.DontOverwrite)
                .AddGlobalResourceDictionaries(resourceReferences)
                .AddGlobalStyleDictionaries(styleReferences)
                .Build();

            // Both templates are evaluated before either result is checked.
            var viewResult = GetTemplateEvaluator().EvaluateTemplate("usercontrol.view", schemaName, contentType, builderResult);

            var codeBehindResult = GetTemplateEvaluator().EvaluateTemplate("usercontrol.codebehind", schemaName, contentType, builderResult);

            // A view error is returned first; the code-behind error is only reported when the view
            // succeeded.
            if (!viewResult.TryPickT0(out var viewFile, out var viewError))
                return viewError;

            if (!codeBehindResult.TryPickT0(out var codeBehindFile, out var codeBehindError))
                return codeBehindError;

            // Only when both succeed does the result hold the two files, view first and then
            // code-behind.
            return new List<FileToCreate> { viewFile, codeBehindFile };

        }

        /// <summary>
        /// Uses only successfully gathered files, so failed evaluations produce no reference.
        /// </summary>
        private static IEnumerable<string> GetResourceFileNamesWithExtension(FileCreationEvaluationResult result)
             => result.FilesToCreate.Select(x => x.FileNameWithExtension);

        /// <summary>
        /// For example, package "Charts" maps to "SiMon_Packages.Avalonia.Charts"; the name is
        /// inserted without changes, dots included.
        /// </summary>
        private static string GetNamespaceForPackageName(string packageName)
        {

            const string packageNamespaceTemplate = "SiMon_Packages.Avalonia.{0}";
            return string.Format(packageNamespaceTemplate, packageName);

        }

    }
}
