/*
 * Assembles the main code-library project of a package export. Build runs one evaluation for each
 * kind of content held in the container: project file, common macro code, macros, macro templates,
 * editor pages, images, and the markdown, version and dependency info files. It then merges their
 * files to create and their errors into one ProjectBuilderResult for the project path. Each
 * single-item method returns either a file to create or an error, and the loops add every result
 * and go on, so one failing item does not stop the rest. Common macro code is evaluated first,
 * because the names of its files are handed to the macro and macro-template builders as extra
 * namespaces.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.FileBuilder;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;
using System.Text;

namespace SiMon_Common.Packages.ProjectBuilder;

/// <summary>
/// All services arrive through the primary constructor and are passed on to the base builder; the
/// underscore fields used below, such as _Container, _Options and the factories, are inherited from
/// it.
/// </summary>
public class CodeLibraryProjectBuilder(PackageExportContainer container, ProjectBuilderArguments options, IPackageProjectLocationManager contentLocator, ITemplateEvaluatorFactory templateEvaluatorFactory, ITemplateFileBuilderFactory templateFileBuilderFactory, IExtendedLogger logger)
    : AbstractSubProjectBuilder(container, options, contentLocator, templateEvaluatorFactory, templateFileBuilderFactory, logger)
{
    /// <summary>
    /// Marks this builder as producing the main project, the same project type used when the
    /// project-file template is evaluated below.
    /// </summary>
    public override PackageProjectType ProjectType { get; } = PackageProjectType.Main;

    /// <summary>
    /// Every evaluation runs before anything is merged, but the Concat chains are deferred, so the
    /// file and error sequences are only enumerated when the caller reads the returned result.
    /// </summary>
    public override FileBuilder.ProjectBuilderResult Build()
    {
        var projectFileResult = EvaluateProjectFile();
        var commonMacroCodeResult = EvaluateCommonMacroCodeItems();
        // Derived from the common macro code result, which is why that evaluation has to run
        // before the macros and macro templates that receive these names.
        var commonMacroCodeItemNames = GetCommonMacroCodeItemNames(commonMacroCodeResult);

        var macrosResult = EvaluateMacros(commonMacroCodeItemNames);
        var macroTemplatesResult = EvaluateMacroTemplates(commonMacroCodeItemNames);
        var editorPagesResult = EvaluateEditorPages();
        var imagesResult = EvaluateImages();
        var infoFileResult = CreateInfoFiles();

        // The order of the Concat calls sets the order of files in the result: project file, info
        // files, images, editor pages, common macro code, macros, then macro templates; the error
        // chain below follows the same order.
        var fileItems = Enumerable.Empty<SiMon_Common.Models.FileToCreate>()
            .Concat(projectFileResult.FilesToCreate)
            .Concat(infoFileResult.FilesToCreate)
            .Concat(imagesResult.FilesToCreate)
            .Concat(editorPagesResult.FilesToCreate)
            .Concat(commonMacroCodeResult.FilesToCreate)
            .Concat(macrosResult.FilesToCreate)
            .Concat(macroTemplatesResult.FilesToCreate);

        var errorItems = Enumerable.Empty<OneOf.Types.Error<ErrorData>>()
            .Concat(projectFileResult.Errors)
            .Concat(infoFileResult.Errors)
            .Concat(imagesResult.Errors)
            .Concat(editorPagesResult.Errors)
            .Concat(commonMacroCodeResult.Errors)
            .Concat(macrosResult.Errors)
            .Concat(macroTemplatesResult.Errors);

        // The path is looked up here rather than taken from an evaluation, so a result with a path
        // is returned even when every item failed.
        var projectPath = GetProjectPath();
        return new(projectPath, fileItems, errorItems);
    }

    #region Private methods to assemble the csproj file

    /// <summary>
    /// Markdown results come first, then the version and dependency files are added together as a
    /// pair.
    /// </summary>
    private FileCreationEvaluationResult CreateInfoFiles()
    {
        var markdownResult = EvaluateMarkdownFiles();
        var versionFile = CreateVersionFile();
        var dependencyFile = CreateDependenciesFile();
        var evaluationResult = new FileCreationEvaluationResult();

        evaluationResult.Add(markdownResult);
        evaluationResult.Add([versionFile, dependencyFile]);

        return evaluationResult;
    }

    private FileCreationEvaluationResult EvaluateMarkdownFiles()
    {
        var evaluationResult = new FileCreationEvaluationResult();
        var markdownFiles = _Container.MarkdownFiles;

        // Only the entry of each pair is used; its item options play no part for markdown files.
        foreach (var (markdownEntry, _) in markdownFiles)
        {
            var name = markdownEntry.FileName;
            var content = markdownEntry.Content;
            var visibleToUsers = markdownEntry.IsVisibleToUser;
            var markdownFileResult = EvaluateMarkdownFile(name, content, visibleToUsers);

            evaluationResult.Add(markdownFileResult);
        }

        return evaluationResult;
    }

    /// <summary>
    /// Writes the version, then the description after an apostrophe and a space, then the version
    /// again, each on its own line; for version 1.2 and description Initial the lines are 1.2, '
    /// Initial and 1.2.
    /// </summary>
    private ProjectContentEvaluationResult CreateVersionFile()
    {
        var location = GetProjectPath();
        var version = _Container.PackageVersion;
        var description = _Container.PackageVersionDescription;
        var sb = new StringBuilder();

        _ = sb.Append(version).AppendLine().Append("' ").Append(description).AppendLine().Append(version).AppendLine();

        var content = sb.ToString();

        // Placed directly at the project path with the fixed name version and extension txt, not
        // in a content-type directory.
        return new SiMon_Common.Models.FileToCreate { FileExtension = "txt", Location = location, FileName = "version" }.SetContent(content);
    }

    private ProjectContentEvaluationResult CreateDependenciesFile()
    {
        var location = GetProjectPath();
        var dependencies = _Container.Dependencies;
        var sb = new StringBuilder();

        // One line per dependency value, in the container's enumeration order, followed by one
        // empty line; with no dependencies the content is just a single line break.
        foreach (var dependency in dependencies)
        {
            _ = sb.Append(dependency.Value.GetDependencyFileString()).AppendLine();
        }

        _ = sb.AppendLine();

        var content = sb.ToString();

        return new SiMon_Common.Models.FileToCreate { FileExtension = "txt", Location = location, FileName = "dependencies" }.SetContent(content);
    }

    /// <summary>
    /// Wraps the single project-file result in a collection result so Build can merge it like the
    /// other kinds.
    /// </summary>
    private FileCreationEvaluationResult EvaluateProjectFile()
    {
        var evaluationResult = new FileCreationEvaluationResult();
        var projectFileResult = EvaluateProjectFileContent();

        evaluationResult.Add(projectFileResult);

        return evaluationResult;
    }

    private FileCreationEvaluationResult EvaluateCommonMacroCodeItems()
    {
        var evaluationResult = new FileCreationEvaluationResult();

        foreach (var (name, code) in _Container.CommonMacroCodeFiles)
        {
            // Entries whose code is null, empty or whitespace create no file and therefore add no
            // name to the namespaces given to the macros.
            if (string.IsNullOrWhiteSpace(code))
            {
                continue;
            }

            var amcFileResult = EvaluateCommonMacroCode(name, code);

            evaluationResult.Add(amcFileResult);
        }

        return evaluationResult;
    }

    private FileCreationEvaluationResult EvaluateMacros(IEnumerable<string> additionalNamespaces)
    {
        var evaluationResult = new FileCreationEvaluationResult();

        // The same additionalNamespaces sequence is passed unchanged to every macro.
        foreach (var (macro, itemOptions) in _Container.Macros)
        {
            var macroResult = EvaluateMacro(macro, itemOptions, additionalNamespaces);

            evaluationResult.Add(macroResult);
        }

        return evaluationResult;
    }

    private FileCreationEvaluationResult EvaluateMacroTemplates(IEnumerable<string> additionalNamespaces)
    {
        var evaluationResult = new FileCreationEvaluationResult();

        foreach (var (macroVorlage, itemOptions) in _Container.MacroTemplates)
        {
            var macroResult = EvaluateMacroTemplate(macroVorlage, itemOptions, additionalNamespaces);

            evaluationResult.Add(macroResult);
        }

        return evaluationResult;
    }

    private FileCreationEvaluationResult EvaluateEditorPages()
    {
        var evaluationResult = new FileCreationEvaluationResult();

        foreach (var editorPageItem in _Container.MacroEditorPages)
        {
            var result = EvaluateEditorPage(editorPageItem);

            evaluationResult.Add(result);
        }

        return evaluationResult;
    }

    private FileCreationEvaluationResult EvaluateImages()
    {
        var evaluationResult = new FileCreationEvaluationResult();

        foreach (var item in _Container.Images)
        {
            var result = EvaluateImage(item);

            evaluationResult.Add(result);
        }

        return evaluationResult;
    }

    private ProjectContentEvaluationResult EvaluateProjectFileContent()
    {
        // If no builder for CodeLibraryProjectFile is available, the whole project file becomes a
        // single error.
        var templateBuilder = _TemplateFileBuilderFactory.Get<CodeLibraryProjectFile>();

        if (templateBuilder is null)
        {
            return "Failed to get template builder for project file".AsError();
        }

        // location
        var projectFilePath = GetProjectPath();
        // The template gets the project path expressed relative to the root, not the absolute
        // path.
        var linkedFilePath = GetPathRelativeToSimonRoot(projectFilePath);

        // content
        var content = templateBuilder.Initialise()
                                     .SetRootNamespace(_Options.PackageName)
                                     .SetRelativePathToSimonRoot(linkedFilePath)
                                     .Build();

        // project file
        var projectName = _ContentLocator.GetProjectName(PackageContentType.Macro, _Options.PackageName);
        // The project name is looked up as Macro content for the package name, and the filled
        // content is evaluated as the project-file template of the main project type.
        var templateEvaluator = GetTemplateEvaluator();
        var evaluationResult = templateEvaluator.EvaluateDefaultTemplate(projectName, "project-file", content, PackageProjectType.Main);

        // done
        return evaluationResult;
    }

    private ProjectContentEvaluationResult EvaluateMarkdownFile(string itemName, string content, bool visibleToUsers)
    {
        const PackageContentType contentType = PackageContentType.MarkdownFile;
        var contentDescription = GetLoggingIdentifier(itemName, contentType);
        var location = GetDirectoryForContentType(contentType);

        // Without a directory for markdown content the item becomes an error instead of a file.
        if (location is null)
        {
            return $"Failed to get location information for {contentDescription}".AsError();
        }

        // file
        var safeName = GetSafeFileName(itemName);
        // Files not visible to users get a leading underscore: an item named Notes is written as
        // _Notes, a visible one keeps the name Notes, both with extension md.
        var fullName = visibleToUsers ? safeName : $"_{safeName}";

        var markdownFileResult = new SiMon_Common.Models.FileToCreate
        {
            Location = location,
            FileName = fullName,
            FileExtension = "md"
        }.SetContent(content);

        return markdownFileResult;
    }

    private ProjectContentEvaluationResult EvaluateCommonMacroCode(string itemName, string code)
    {
        const PackageContentType contentType = PackageContentType.CommonMacroCode;
        var contentDescription = GetLoggingIdentifier(itemName, contentType);
        // Names gain an AMC suffix unless they already end in amc in any letter case: Helpers
        // becomes HelpersAMC, while ToolsAmc stays as it is; this one name serves as both class
        // name and evaluated file name.
        var fileName = itemName.EndsWith("amc", StringComparison.InvariantCultureIgnoreCase) ? itemName : $"{itemName}AMC";
        var templateBuilder = _TemplateFileBuilderFactory.Get<CommonMacroCodeBuilder>();

        // A missing builder turns only this item into an error; the loop in
        // EvaluateCommonMacroCodeItems goes on with the next entry.
        if (templateBuilder is null)
        {
            return $"Failed to get template builder for {contentDescription}".AsError();
        }

        // content
        var content = templateBuilder.Initialise()
                                     .SetFileContent(code)
                                     .SetClassName(fileName)
                                     .AddHostCompilationNamespaces(true)
                                     .Build();

        // macro file
        var templateEvaluator = GetTemplateEvaluator();
        // The evaluator is given the suffixed name rather than the original item name.
        var evaluationResult = templateEvaluator.EvaluateDefaultTemplate(fileName, contentType, content);

        // done
        return evaluationResult;
    }

    /// <summary>
    /// Builds the macro class from the macro text, named after the macro, with the item's
    /// DontOverwrite option, the host compilation namespaces and the common macro code names as
    /// extra namespaces, then evaluates it as Macro content.
    /// </summary>
    private ProjectContentEvaluationResult EvaluateMacro(clsMacro macro, ExportItemOptions itemOptions, IEnumerable<string> additionalNamespaces)
    {
        var macroName = macro.sName;
        const PackageContentType contentType = PackageContentType.Macro;
        var contentDescription = GetLoggingIdentifier(macroName, contentType);
        var templateBuilder = _TemplateFileBuilderFactory.Get<MacroCodeBuilder>();

        if (templateBuilder is null)
        {
            return $"Failed to get template builder for {contentDescription} (did you call Builder.Initialise()?)".AsError();
        }

        // content
        var content = templateBuilder.Initialise()
                                     .SetFileContent(macro.MacroText)
                                     .SetClassName(macro.sName)
                                     .SetDontOverride(itemOptions.DontOverwrite)
                                     .AddHostCompilationNamespaces(true)
                                     .AddNamespaces(additionalNamespaces)
                                     .Build();

        // macro file
        var templateEvaluator = GetTemplateEvaluator();
        var evaluationResult = templateEvaluator.EvaluateDefaultTemplate(macroName, contentType, content);

        // done
        return evaluationResult;
    }

    /// <summary>
    /// Same steps as EvaluateMacro, differing only in the builder type and the MacroTemplate
    /// content type.
    /// </summary>
    private ProjectContentEvaluationResult EvaluateMacroTemplate(clsMacroVorlage macroTemplate, ExportItemOptions itemOptions, IEnumerable<string> additionalNamespaces)
    {
        var macroName = macroTemplate.sName;
        const PackageContentType contentType = PackageContentType.MacroTemplate;
        var contentDescription = GetLoggingIdentifier(macroName, contentType);
        var templateBuilder = _TemplateFileBuilderFactory.Get<MacroTemplateCodeBuilder>();

        if (templateBuilder is null)
        {
            return $"Failed to get template builder for {contentDescription}".AsError();
        }

        // content
        var content = templateBuilder.Initialise()
                                     .SetFileContent(macroTemplate.MacroText)
                                     .SetClassName(macroTemplate.sName)
                                     .SetDontOverride(itemOptions.DontOverwrite)
                                     .AddHostCompilationNamespaces(true)
                                     .AddNamespaces(additionalNamespaces)
                                     .Build();

        // macro file
        var templateEvaluator = GetTemplateEvaluator();
        var evaluationResult = templateEvaluator.EvaluateDefaultTemplate(macroName, contentType, content);

        // done
        return evaluationResult;
    }

    /// <summary>
    /// Editor pages are stored as their JSON serialization, named after the page header and placed
    /// in the directory for editor pages.
    /// </summary>
    private ProjectContentEvaluationResult EvaluateEditorPage(PelroVan.WPF.MacroEditorV2.Models.EditorPage item)
    {
        const PackageContentType contentType = PackageContentType.MacroEditorPage;
        var itemName = item.PageHeader;
        var contentDescription = GetLoggingIdentifier(itemName, contentType);
        // The empty start value is never written out, because a serialization failure returns from
        // the catch block before the file is built.
        var binaryContent = string.Empty;

        try
        {
            binaryContent = Newtonsoft.Json.JsonConvert.SerializeObject(item);
        }
        catch (Exception exception)
        {
            // The error carries the caught exception, so the cause of the failed serialization
            // stays with the error.
            return $"Failed to serialize page {item.PageHeader}".AsError(exception);
        }

        // location
        var location = GetDirectoryForContentType(contentType);

        if (location is null)
        {
            return $"Failed to get location information for {contentDescription}".AsError();
        }

        // file
        var editorPageResult = new SiMon_Common.Models.FileToCreate
        {
            Location = location,
            FileName = GetSafeFileName(itemName),
            FileExtension = "json"
        }.SetContent(binaryContent);

        return editorPageResult;
    }

    private ProjectContentEvaluationResult EvaluateImage(clsBilder item)
    {
        const PackageContentType contentType = PackageContentType.Image;
        // The file name is taken from the original name without extension, and the extension is
        // read from the item separately, so it stays as it was while the name is made safe; both
        // come without a dot, as FileToCreate puts one between them.
        var itemName = Path.GetFileNameWithoutExtension(item.Orgname);
        // The logging identifier uses the full original name with its extension, unlike the file
        // name built from itemName.
        var contentDescription = GetLoggingIdentifier(item.Orgname, contentType);
        var binaryContent = item.Binary;
        var fileExtension = item.GetFileExtension().TrimStart('.');

        // location
        var location = GetDirectoryForContentType(contentType);

        // Without an image directory the item becomes an error, and its bytes are not used.
        if (location is null)
        {
            return $"Failed to get location information for {contentDescription}".AsError();
        }

        // file
        var imageResult = new SiMon_Common.Models.FileToCreate
        {
            Location = location,
            FileName = GetSafeFileName(itemName),
            FileExtension = fileExtension
        }.SetContent(binaryContent);

        return imageResult;
    }

    /// <summary>
    /// Only files that were actually created contribute a name, so failed or skipped common macro
    /// code adds no namespace; the Select is deferred and reads the result each time it is
    /// enumerated.
    /// </summary>
    private static IEnumerable<string> GetCommonMacroCodeItemNames(FileCreationEvaluationResult result) => result.FilesToCreate.Select(x => x.FileName);

    #endregion
}
