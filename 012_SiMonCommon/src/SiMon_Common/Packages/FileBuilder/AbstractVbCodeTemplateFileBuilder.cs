using System.Collections.Generic;
using System.Text;
using SiMon_Classes;
using SiMon_Common.Interfaces.Templates;
using SiMon_Compilation;

namespace SiMon_Common.Packages.FileBuilder;

/// <summary>
/// Base for builders that fill a VB code template, where the $namespaces$ variable receives the
/// generated Imports header.
/// </summary>
public abstract class AbstractVbCodeTemplateFileBuilder<TBuilder> : AbstractTemplateFileBuilder<TBuilder> where TBuilder : AbstractVbCodeTemplateFileBuilder<TBuilder>
{
    /// <summary>
    /// The default is true, so the host compilation imports are written unless a caller opts out
    /// through AddHostCompilationNamespaces(false).
    /// </summary>
    protected bool _AddHostCompilationNamespaces = true;

    /// <summary>
    /// Represents the namespace references that are added into the start of the code.<br/>
    /// All references are included after the <see cref="VBCodeBuilder.AppendCodeStartupImports(StringBuilder)"/>.</summary>
    protected readonly List<string> _NamespaceReferences = new();

    protected AbstractVbCodeTemplateFileBuilder(ITemplateProviderFactory templateProviderFactory, IExtendedLogger logger) : base(templateProviderFactory, logger)
    {
    }

    /// <summary>
    /// Explicitly defines, whether the default namespaces, as defined in the compilation, should be included in the header of this macro-code.<br/>
    /// By default, this is <c>true</c>
    /// </summary>
    /// <param name="add">Determines the value to set (default: true)</param>
    /// <returns>This instance for chaining</returns>
    public TBuilder AddHostCompilationNamespaces(bool add = true)
    {
        _AddHostCompilationNamespaces = add;
        // The cast holds because the generic constraint makes every TBuilder a subclass of this
        // type.
        return (TBuilder)this;
    }

    /// <summary>
    /// Adds the specified <c>reference</c> to the<br/>
    /// list of references/imports that are added into the final file.<br/>
    /// The references are added after optionally included system-imports.
    /// </summary>
    /// <param name="reference">The given namespace reference</param>
    /// <returns>This instance for chaining</returns>
    /// <include file='Tags.xml' path='Tags/Builder[@name="BuilderSettings"]'/>
    public TBuilder AddNamespace(string reference)
    {
        // Duplicates are not filtered, so adding the same namespace twice writes the same Imports
        // line twice.
        _NamespaceReferences.Add(reference);
        return (TBuilder)this;
    }

    /// <summary>
    /// References are added after optionally included system-imports.
    /// </summary>
    /// <inheritdoc cref="AddNamespace(System.String)"/>
    public TBuilder AddNamespaces(IEnumerable<string> references)
    {
        _NamespaceReferences.AddRange(references);
        return (TBuilder)this;
    }

    /// <summary>
    /// This runs before the template is filled, so the $namespaces$ variable already exists when
    /// replacement happens.
    /// </summary>
    protected override void BeforeBuild()
    {
        BuildNamespaces();
    }

    /// <summary>
    /// Host imports always come before the caller's namespaces. If there are no host imports and no
    /// references, $namespaces$ is set to an empty string.
    /// </summary>
    protected void BuildNamespaces()
    {
        // Namespaces that need importing
        var importsSb = new StringBuilder();
        if (_AddHostCompilationNamespaces)
        {
            VBCodeBuilder.AppendCodeStartupImports(importsSb);
        }

        foreach (var imp in _NamespaceReferences)
        {
            // Each reference becomes its own line, for example "System.Linq" becomes "Imports
            // System.Linq".
            importsSb.AppendFormat("Imports {0}", imp).AppendLine();
        }

        SetNamespaces(importsSb.ToString());
    }

    private void SetNamespaces(string value) => this.SetVariable("$namespaces$", value, matchCase: false);
}
