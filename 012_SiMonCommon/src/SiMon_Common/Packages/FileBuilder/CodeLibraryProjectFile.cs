/*
 * Fills the "codelibrary.project" template with a root namespace, a relative path to the SiMon
 * root and a block of project references. References are only collected by the Add methods and are
 * written in BeforeBuild, one ProjectReference per entry. Unlike the Avalonia project file, no
 * existence check is made and nothing is commented out.
 */
using System.Collections.Generic;
using System.Text;
using SiMon_Classes;
using SiMon_Common.Interfaces.Templates;

namespace SiMon_Common.Packages.FileBuilder;

public class CodeLibraryProjectFile : AbstractTemplateFileBuilder<CodeLibraryProjectFile>
{
    private static readonly string _ProjectReferenceTemplateFormat = "<ProjectReference Include=\"{0}\" />";

    private readonly List<ProjectReference> _ProjectReferences = new();

    public CodeLibraryProjectFile(ITemplateProviderFactory templateProviderFactory, IExtendedLogger logger) : base(templateProviderFactory, logger)
    {
    }

    protected override string GetTemplatesIdentifier() => "codelibrary.project";

    public CodeLibraryProjectFile SetRootNamespace(string value) => SetVariable("$rootnamespace$", value, matchCase: false);
    public CodeLibraryProjectFile SetRelativePathToSimonRoot(string value) => SetVariable("$relative-path-to-simon-root$", value, matchCase: false);

    public CodeLibraryProjectFile AddProjectReferences(IEnumerable<ProjectReference> references)
    {
        _ProjectReferences.AddRange(references);
        return this;
    }

    public CodeLibraryProjectFile AddProjectReference(ProjectReference reference)
    {
        _ProjectReferences.Add(reference);
        return this;
    }

    protected override void BeforeBuild()
    {
        BuildProjectReferences();
    }

    /// <summary>
    /// An empty list passes the key to SetEmpty. Otherwise each ReferencePath is inserted verbatim,
    /// in order and with duplicates kept; for example "..\Lib\Lib.vbproj" becomes
    /// &lt;ProjectReference Include="..\Lib\Lib.vbproj" /&gt;.
    /// </summary>
    private void BuildProjectReferences()
    {
        const string key = "$project-references$";
        var templFormat = _ProjectReferenceTemplateFormat;

        var references = _ProjectReferences;
        if (references.Count == 0)
        {
            SetEmpty(key, true);
        }
        else
        {
            var builder = new StringBuilder();
            foreach (var reference in references)
            {
                var refPath = reference.ReferencePath;
                builder.AppendFormat(templFormat, refPath);
                builder.AppendLine();
            }

            var content = builder.ToString();
            SetVariable(key, content, matchCase: false);
        }
    }
}
