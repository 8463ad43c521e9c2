/*
 * Declares template evaluation overloads that combine a file name, a content type given as an enum
 * or a description, and a TemplateFileBuilderResult into a ProjectContentEvaluationResult.
 */
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.FileBuilder;
using SiMon_Common.Packages.ProjectBuilder;

namespace SiMon_Common.Packages.Contracts;

public interface ITemplateEvaluator
{
    ProjectContentEvaluationResult EvaluateDefaultTemplate(
        string itemFileName, 
        PackageContentType contentType,
        TemplateFileBuilderResult templateResult);

    /// <summary>
    /// Description-based overloads take an optional project type that is Main when omitted.
    /// </summary>
    ProjectContentEvaluationResult EvaluateDefaultTemplate(
        string itemFileName, 
        string contentTypeDescription,
        TemplateFileBuilderResult templateResult, 
        PackageProjectType projectType = PackageProjectType.Main);

    /// <summary>
    /// Unlike EvaluateDefaultTemplate, these overloads name the template through an explicit key.
    /// </summary>
    ProjectContentEvaluationResult EvaluateTemplate(
        string templateKey, 
        string itemFileName, 
        PackageContentType contentType,
        TemplateFileBuilderResult templateResult);

    ProjectContentEvaluationResult EvaluateTemplate(
        string templateKey, 
        string itemFileName, 
        string contentTypeDescription,
        TemplateFileBuilderResult templateResult, 
        PackageProjectType projectType = PackageProjectType.Main);

    /// <summary>
    /// This is the only overload with an item location alongside the file name; its
    /// contentTypeDescription parameter is the enum type, not a string.
    /// </summary>
    ProjectContentEvaluationResult EvaluateTemplate(
        string templateKey, 
        string itemLocation, 
        string itemFileName, 
        PackageContentType contentTypeDescription,
        TemplateFileBuilderResult templateResult);
}
