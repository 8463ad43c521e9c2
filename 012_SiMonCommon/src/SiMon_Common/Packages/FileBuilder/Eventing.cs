/*
 * Declares the small reference records used when building project files. It also declares the
 * mutable result of a template file build, whose collections start empty and are filled in place
 * through get-only properties.
 */
using System.Collections.Generic;
using SiMon_Common.Models;

namespace SiMon_Common.Packages.FileBuilder;

public record ProjectDependency(string DependencyPackageName);

public record ProjectReference(string ReferencePath);

public record RelativeProjectReference(string PackageName, string AbsolutePath, string RelativePath);

public record ResourceReference(string PackageName, string RelativePathToResource);

public class TemplateFileBuilderResult
{
    public TemplateDataCollection Templates { get; } = [];
    public Dictionary<string, string> Replacements { get; } = [];
    public Dictionary<string, string> FileContent { get; } = [];
    public List<ForgottenReplacement> ForgottenReplaces { get; } = [];
}
