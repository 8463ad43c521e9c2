/*
 * Fills the "avalonia.project" template with a root namespace, a relative path to the SiMon root,
 * a package name and a block of project references. The three setters write their template
 * variables at once. References passed to AddProjectReferences are only collected, and BeforeBuild
 * turns them into text after the base class's BeforeBuild has run. Each reference becomes one
 * ProjectReference element, wrapped in an XML comment when the referenced project file is missing
 * on disk at build time.
 */
using System.Collections.Generic;
using System.IO;
using System.Text;
using SiMon_Classes;
using SiMon_Common.Interfaces.Templates;
using SiMon_Common.Packages.Contracts;

namespace SiMon_Common.Packages.FileBuilder;

public class AvaloniaLibraryProjectFile : AbstractTemplateFileBuilder<AvaloniaLibraryProjectFile>
{
    private readonly IPackageProjectLocationManager _ContentLocator;
    /// <summary>
    /// Keeps references in the order they were added; duplicates are not removed, so each one
    /// produces its own line.
    /// </summary>
    private readonly List<RelativeProjectReference> _ProjectDependencies = new();

    public AvaloniaLibraryProjectFile(IPackageProjectLocationManager contentLocator, ITemplateProviderFactory templateProviderFactory, IExtendedLogger logger) :
        base(templateProviderFactory, logger)
    {
        _ContentLocator = contentLocator;
    }

    protected override string GetTemplatesIdentifier() => "avalonia.project";

    public AvaloniaLibraryProjectFile SetRootNamespace(string value) => SetVariable("$rootnamespace$", value, matchCase: false);
    public AvaloniaLibraryProjectFile SetRelativePathToSimonRoot(string value) => SetVariable("$relative-path-to-simon-root$", value, matchCase: false);
    public AvaloniaLibraryProjectFile SetPackageName(string value) => SetVariable("$packagename$", value, matchCase: false);

    public AvaloniaLibraryProjectFile AddProjectReferences(IEnumerable<RelativeProjectReference> dependencies)
    {
        _ProjectDependencies.AddRange(dependencies);

        return this;
    }

    protected override void BeforeBuild()
    {
        base.BeforeBuild();
        BuildReferences();
    }

    private void BuildReferences()
    {
        const string projRefTempl = "<ProjectReference Include=\"{0}\" />";

        var subProjsSb = new StringBuilder();
        // Blank indented lines and two header comments frame the block, so even with no
        // dependencies $project-references$ gets this header text rather than an empty value.
        subProjsSb.AppendTabs(2).AppendLine();
        subProjsSb.AppendTabs(2).AppendXmlComment("References to the avalonia-projects of dependency-packages").AppendLine();
        subProjsSb.AppendTabs(2).AppendXmlComment("The reference is commented out if the referenced project did not exist at the time of creation").AppendLine();
        subProjsSb.AppendTabs(2).AppendLine();

        foreach (var dependency in _ProjectDependencies)
        {
            var absolutePath = dependency.AbsolutePath;
            var relativePath = dependency.RelativePath;
            var value = string.Format(projRefTempl, relativePath);
            subProjsSb.AppendTabs(2);
            // The existence check uses AbsolutePath while the Include attribute gets RelativePath.
            // For example, a reference whose RelativePath is ../Pkg/Pkg.csproj is written
            // commented out if its AbsolutePath does not exist when the file is generated.
            if (!File.Exists(absolutePath))
            {
                subProjsSb.AppendXmlComment(value);
            }
            else
            {
                subProjsSb.Append(value);
            }

            subProjsSb.AppendLine();
        }

        subProjsSb.AppendTabs(2).AppendLine();
        SetVariable("$project-references$", subProjsSb.ToString(), matchCase: false);
    }
}
