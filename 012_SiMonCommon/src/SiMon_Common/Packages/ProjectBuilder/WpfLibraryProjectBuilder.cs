/*
 * Builds the WPF sub-project of a package: a project file, one resource dictionary for each
 * non-blank XAML resource in the container, and a view plus code-behind pair for each XAML schema.
 * Styles are evaluated before schemas because their file names become resource references handed
 * to every user control. Each stage collects its files and errors in a
 * FileCreationEvaluationResult, and Build merges them. The project file is emitted only when at
 * least one style or schema file exists, but its errors are always reported.
 */
using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.FileBuilder;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.ProjectBuilder;

public class WpfLibraryProjectBuilder : AbstractSubProjectBuilder
{
    public override PackageProjectType ProjectType => PackageProjectType.Wpf;

    public WpfLibraryProjectBuilder(
        PackageExportContainer container,
        ProjectBuilderArguments options,
        IPackageProjectLocationManager contentLocator,
        ITemplateEvaluatorFactory templateEvaluatorFactory, 
        ITemplateFileBuilderFactory templateFileBuilderFactory,
        IExtendedLogger logger
    ) : base(container, options, contentLocator, templateEvaluatorFactory, templateFileBuilderFactory, logger)
    {

    }

    public override ProjectBuilderResult Build()
    {
        // Evaluated unconditionally, so its errors show up even when its file is later dropped.
        var projectFile = EvaluateProjectFile();
        
        var styles = EvaluateXamlStyles();
        var xamlStyles = BuildStyleResourceReferences(styles);
        
        var xamls = EvaluateXamls(xamlStyles);

        var allFilesToCreate = EmptyContent
            .Concat(styles.FilesToCreate)
            .Concat(xamls.FilesToCreate);

        // With zero usable styles and zero schemas the result has no files at all, not even a
        // successfully built project file; otherwise the project file is appended after the
        // content files.
        var filesToCreate = allFilesToCreate.Any()
            ? allFilesToCreate.Concat(projectFile.FilesToCreate) 
            : Array.Empty<FileToCreate>();

        // Errors from all three stages are kept whether or not any files are emitted.
        var errors = EmptyErrors
            .Concat(projectFile.Errors)
            .Concat(styles.Errors)
            .Concat(xamls.Errors);

        var projectPath = GetProjectPath();
        return new ProjectBuilderResult(projectPath, filesToCreate, errors);
    }
    
    #region Blocks
    private FileCreationEvaluationResult EvaluateProjectFile()
    {
        var results = new FileCreationEvaluationResult();

        results.Add(EvaluateProjectFileContent());
        return results;
    }

    private IEnumerable<ResourceReference> BuildStyleResourceReferences(FileCreationEvaluationResult styles)
    {
        const PackageContentType contentType = PackageContentType.WpfStyle;
        
        // Only styles that evaluated successfully have files here, so a failed style gets no
        // resource reference.
        var stylesFileNamesWithExtensions = GetResourceFileNamesWithExtension(styles);
        
        // The directory and project name are resolved once, and every style path reuses them.
        var relativeDirectoryPathForStyles = GetRelativeDirectoryForContentType(contentType);
        // Each file name is combined with the WpfStyle directory and passed through
        // ReplacePathSeparators with "/" and "\\" before being paired with the project name.
        var resourcePaths = stylesFileNamesWithExtensions.Select(x => Path.Combine(relativeDirectoryPathForStyles, x).ReplacePathSeparators("/", "\\"));
        var projectName = GetProjectName(contentType);
        return resourcePaths.Select(x => new ResourceReference(projectName, x));
    }
    #endregion
    
    #region XAML Styles
    private FileCreationEvaluationResult EvaluateXamlStyles()
    {
        var results = new FileCreationEvaluationResult();
        // Entries with blank or whitespace-only content are skipped without adding a file or an
        // error.
        foreach(var (name, code) in _Container.XamlResourceFiles)
        {
            if(string.IsNullOrWhiteSpace(code))
            {
                continue;
            }
            
            var result = EvaluateXamlStyle(name, code);
            results.Add(result);
        }
        
        return results;
    }
    #endregion

    #region XAML
    private FileCreationEvaluationResult EvaluateXamls(IEnumerable<ResourceReference> resourceDictionaries)
    {
        var results = new FileCreationEvaluationResult();
        // The same lazy reference sequence is given to every schema, so it is enumerated again for
        // each one.
        foreach(var (schema, itemOptions) in _Container.XamlSchemas)
        {
            var result = EvaluateSchema(schema, itemOptions, resourceDictionaries);
            results.Add(result);
        }
        
        return results;
    }
    #endregion
    
    #region Evaluations
    private ProjectContentEvaluationResult EvaluateProjectFileContent()
    {
        var builder = _TemplateFileBuilderFactory.Get<WpfLibraryProjectFile>();
        if (builder == null)
        {
            return "Failed to get template builder for project file".AsError();
        }

        var projectLocation = GetProjectPath();
        // The project's location relative to the SiMon root is written into the project file
        // template.
        var pathRelativeToSimonRoot = GetPathRelativeToSimonRoot(projectLocation);
        var templateResult = builder.Initialise()
            .SetRootNamespace(_Options.PackageName)
            .SetPackageName(_Options.PackageName)
            .SetRelativePathToSimonRoot(pathRelativeToSimonRoot)
            .Build();

        
        // The project file name comes from the WpfSchema content type with search depth 2, while
        // its location is resolved for the Wpf project type.
        var projectName = _ContentLocator.GetProjectName(PackageContentType.WpfSchema, _Options.PackageName, 2);
        return GetTemplateEvaluator().EvaluateDefaultTemplate(projectName, "project-file", templateResult, PackageProjectType.Wpf);
    }
    
    private ProjectContentEvaluationResult EvaluateXamlStyle(string itemName, string code)
    {
        const PackageContentType contentType = PackageContentType.WpfStyle;
        
        var identifier = GetLoggingIdentifier(itemName, contentType);
        var builder = _TemplateFileBuilderFactory.Get<WpfResourceDictionary>();
        if (builder == null)
        {
            return $"Failed to get template builder for {identifier}".AsError();
        }

        // The resource code is used verbatim as file content and evaluated under the default
        // "template" key in the WpfStyle directory.
        var templateResult = builder.Initialise().SetFileContent(code).Build();
        return GetTemplateEvaluator().EvaluateDefaultTemplate(itemName, contentType, templateResult);
    }
    
    private ProjectContentEvaluationResults EvaluateSchema(
        clsSchemaXAML schema,
        ExportItemOptions itemOptions,
        IEnumerable<ResourceReference> resourceDictionaries
    )
    {
        var itemName = schema.sName;
        var packageName = _Options.PackageName;
        const PackageContentType contentType = PackageContentType.WpfSchema;
        
        var loggingIdentifier = GetLoggingIdentifier(itemName, contentType);
        var builder = _TemplateFileBuilderFactory.Get<WpfUserControl>();
        if (builder == null)
        {
            return $"Failed to get template builder for {loggingIdentifier} (did you call Builder.Initialise()?)".AsError();
        }

        // Every user control gets the package name as its namespace, the item's DontOverwrite
        // option and all global style references.
        var templateResult = builder.Initialise()
            .SetFileContent(schema.bXAML)
            .SetSafeItemRootName(schema.sName)
            .SetDefaultNamespace(packageName)
            .SetDontOverride(itemOptions.DontOverwrite)
            .AddGlobalResourceDictionaries(resourceDictionaries)
            .Build();
        
        // Both files come from one build result under separate keys and are evaluated before
        // either is checked; if both fail, only the view's error is returned.
        var mainFile = GetTemplateEvaluator().EvaluateTemplate("usercontrol.view", itemName, contentType, templateResult);
        var codeBehindFile = GetTemplateEvaluator().EvaluateTemplate("usercontrol.codebehind", itemName, contentType, templateResult);

        if(!mainFile.TryPickT0(out var mainResult, out var error))
        {
            return error;
        }

        if (!codeBehindFile.TryPickT0(out var codeBehindResult, out error))
        {
            return error;
        }
        
        // Returned together as one result, so a schema yields either both files or a single error.
        var projectContentEvaluationResults = new List<FileToCreate> { mainResult, codeBehindResult };
        return projectContentEvaluationResults;
    }
    #endregion
    
    #region Helpers
    private static IEnumerable<string> GetResourceFileNamesWithExtension(FileCreationEvaluationResult result) => result.FilesToCreate.Select(x => x.FileNameWithExtension);
    #endregion
}
