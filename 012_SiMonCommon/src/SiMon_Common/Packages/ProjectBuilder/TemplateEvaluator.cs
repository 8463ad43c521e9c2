/*
 * Turns a built template result into one file to create, or into an error message. Each
 * EvaluateTemplate overload runs the same checks in the same order: required forgotten
 * replacements, then the template stored under the key, then the content generated under that key,
 * then a location, and the first failing check becomes the returned error. The overloads differ
 * only in where the location comes from: the project directory for a project type, a location the
 * caller passes in, or the directory for a content type. Both EvaluateDefaultTemplate methods use
 * the key "template". Locator lookups use the root directory from the builder arguments and a
 * search depth of 2.
 */
using OneOf.Types;
using SiMon_Common.Extensions;
using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.FileBuilder;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.ProjectBuilder;

public class TemplateEvaluator :  ITemplateEvaluator
{
    private readonly IPackageProjectLocationManager _ContentLocator;
    private readonly ProjectBuilderArguments _Options;

    public TemplateEvaluator(IPackageProjectLocationManager contentLocator, ProjectBuilderArguments options)
    {
        _ContentLocator = contentLocator;
        _Options = options;
    }

    /// <summary>
    /// Uses the key "template" and resolves the location through the project directory for
    /// projectType, which defaults to Main.
    /// </summary>
    public ProjectContentEvaluationResult EvaluateDefaultTemplate(string itemFileName, string contentTypeDescription, TemplateFileBuilderResult templateResult, PackageProjectType projectType = PackageProjectType.Main)
    {
        const string templateKey = "template";
        return EvaluateTemplate(templateKey, itemFileName, contentTypeDescription, templateResult, projectType);
    }
    
    /// <summary>
    /// Uses the key "template" and resolves the location from the content type's directory.
    /// </summary>
    public ProjectContentEvaluationResult EvaluateDefaultTemplate(string itemFileName, PackageContentType contentType, TemplateFileBuilderResult templateResult)
    {
        const string templateKey = "template";
        return EvaluateTemplate(templateKey, itemFileName, contentType, templateResult);
    }

    public ProjectContentEvaluationResult EvaluateTemplate(string templateKey, string itemFileName, string contentTypeDescription, TemplateFileBuilderResult templateResult, PackageProjectType projectType = PackageProjectType.Main)
    {
        // Only replacements not marked optional count; with forgotten keys A (required) and B
        // (optional) the error names just "A".
        if (HasForgottenReplacements(templateResult))
        {
            return ReturnErrorForForgottenReplacements(templateResult, itemFileName);
        }
        
        // Templates and FileContent are both indexed by templateKey; the template supplies the
        // file extension and FileContent supplies the text.
        if (!templateResult.Templates.TryGetValue(templateKey, out var template))
        {
            return $"Failed to get template for {itemFileName}".AsError();
        }

        if (!templateResult.FileContent.TryGetValue(templateKey, out var code))
        {
            return $"File builder for {templateKey} produced no content".AsError();
        }
        
        // When UseTargetLocationToCreateProject is set, this lookup starts from TargetLocation
        // instead of the SiMon root.
        var projectPath = GetProjectPath(projectType, _Options.PackageName);
        if (projectPath == null)
        {
            return $"Failed to get location information for {itemFileName}".AsError();
        }
               
        return new FileToCreate
        {
            Location = projectPath,
            FileName = itemFileName,
            FileExtension = template.FileExtension,
            FileContentType = contentTypeDescription.GetContentTypeDescription(template.FileExtension)
        }.SetContent(code);
    }
    
    /// <summary>
    /// The location is taken as given, so unlike the other overloads this one has no
    /// failed-location error.
    /// </summary>
    public ProjectContentEvaluationResult EvaluateTemplate(string templateKey, string itemLocation, string itemFileName, PackageContentType contentTypeDescription, TemplateFileBuilderResult templateResult)
    {
        if (HasForgottenReplacements(templateResult))
        {
            return ReturnErrorForForgottenReplacements(templateResult, itemFileName);
        }
        
        if (!templateResult.Templates.TryGetValue(templateKey, out var template))
        {
            return $"Failed to get template for {itemFileName}".AsError();
        }

        if (!templateResult.FileContent.TryGetValue(templateKey, out var code))
        {
            return $"File builder for {templateKey} produced no content".AsError();
        }
               
        return new FileToCreate
        {
            Location = itemLocation,
            FileName = itemFileName,
            FileExtension = template.FileExtension,
            FileContentType = contentTypeDescription.GetContentTypeDescription(template.FileExtension)
        }.SetContent(code);
    }
    
    /// <summary>
    /// All messages use "name (ContentType)", for example "Button (WpfSchema)", so errors for the
    /// same file name under different content types can be told apart.
    /// </summary>
    public ProjectContentEvaluationResult EvaluateTemplate(string templateKey, string itemFileName, PackageContentType contentType, TemplateFileBuilderResult templateResult)
    {
        var loggingIdentifier = GetLoggingIdentifier(itemFileName, contentType);
        
        if (HasForgottenReplacements(templateResult))
        {
            return ReturnErrorForForgottenReplacements(templateResult, loggingIdentifier);
        }
        
        if (!templateResult.Templates.TryGetValue(templateKey, out var template))
        {
            return $"Failed to get template for {loggingIdentifier}".AsError();
        }

        if (!templateResult.FileContent.TryGetValue(templateKey, out var code))
        {
            return $"File builder for {loggingIdentifier} produced no content".AsError();
        }
        
        // A null directory from the locator is reported as an error rather than producing a file
        // with no location.
        var location = GetDirectoryForContentType(contentType);
        if (location == null)
        {
            return $"Failed to get location information for {loggingIdentifier}".AsError();
        }
               
        return new FileToCreate
        {
            Location = location,
            FileName = itemFileName,
            FileExtension = template.FileExtension,
            FileContentType = contentType.GetContentTypeDescription(template.FileExtension)
        }.SetContent(code);
    }
    
    private static bool HasForgottenReplacements(TemplateFileBuilderResult templateResult) 
        => templateResult.ForgottenReplaces.Any(x => !x.IsOptional);

    private static Error<ErrorData> ReturnErrorForForgottenReplacements(TemplateFileBuilderResult templateResult, string identifier)
        => ($"Forgotten replacements for {identifier}: {GetForgottenReplacementString(templateResult)}")
            .AsError();

    /// <summary>
    /// Required keys are joined with "; ", so missing A and C read "A; C".
    /// </summary>
    private static string GetForgottenReplacementString(TemplateFileBuilderResult result) 
        => string.Join("; ", result.ForgottenReplaces.Where(x => !x.IsOptional)
            .Select(x => x.Key));

    private static string GetLoggingIdentifier(string itemIdentifier, PackageContentType contentType) 
        => $"{itemIdentifier} ({contentType})";

    private string GetDirectoryForContentType(PackageContentType contentType)
    {
        const int maxSearchDepth = 2;
        var packageName = _Options.PackageName;
        
        var rootDirectory = _Options.SimonRootDirectory;
        return _ContentLocator.GetPackageContentDirectory(rootDirectory, contentType, packageName, maxSearchDepth);
    }
    
    /// <summary>
    /// Unlike the other lookups, a missing TargetLocation while the flag is set throws
    /// InvalidOperationException instead of returning an error result.
    /// </summary>
    private string GetProjectPath(PackageProjectType packageProjectType, string packageName)
    {
        const int maxSearchDepth = 2;
        
        var rootDirectory = _Options.SimonRootDirectory;
        if(_Options.UseTargetLocationToCreateProject)
        {
            rootDirectory = _Options.TargetLocation
                            ?? throw new InvalidOperationException("Target location was not set");
        }
        
        return _ContentLocator.GetProjectDirectory(rootDirectory, packageProjectType, packageName, maxSearchDepth);
    }
}
