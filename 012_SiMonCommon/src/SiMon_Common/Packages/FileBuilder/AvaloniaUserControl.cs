/*
 * Fills the "avalonia.usercontrol" template with a default namespace, an item root name, free
 * content and two blocks of include lines. The Add methods collect resource and style
 * dictionaries, and BeforeBuild turns them into $resource-dictionaries$ and $style-dictionaries$,
 * one include line per reference, in the order added. AddMetaInformation writes XML comments for a
 * do-not-override marker, the description and the tags, so this metadata stays valid inside an
 * axaml file.
 */
using System.Collections.Generic;
using System.Text;
using SiMon_Classes;
using SiMon_Common.Interfaces.Templates;

namespace SiMon_Common.Packages.FileBuilder;

public class AvaloniaUserControl : AbstractTemplateFileBuilder<AvaloniaUserControl>
{
    private readonly List<ResourceReference> _GlobalResourceDictionaries = new();
    private readonly List<ResourceReference> _GlobalStyleDictionaries = new();

    public AvaloniaUserControl(ITemplateProviderFactory templateProviderFactory, IExtendedLogger logger) : base(templateProviderFactory, logger)
    {
    }

    protected override string GetTemplatesIdentifier() => "avalonia.usercontrol";

    public AvaloniaUserControl SetDefaultNamespace(string value) => SetVariable("$defaultnamespace$", value, matchCase: false);
    public AvaloniaUserControl SetSafeItemRootName(string value) => SetVariable("$safeitemrootname$", value, matchCase: false);
    public AvaloniaUserControl SetFileContent(string value) => SetVariable("$file-content$", value, matchCase: false);

    public AvaloniaUserControl AddGlobalResourceDictionary(ResourceReference reference)
    {
        _GlobalResourceDictionaries.Add(reference);
        return this;
    }

    public AvaloniaUserControl AddGlobalResourceDictionaries(IEnumerable<ResourceReference> references)
    {
        _GlobalResourceDictionaries.AddRange(references);
        return this;
    }

    public AvaloniaUserControl AddGlobalStyleDictionary(ResourceReference reference)
    {
        _GlobalStyleDictionaries.Add(reference);
        return this;
    }

    public AvaloniaUserControl AddGlobalStyleDictionaries(IEnumerable<ResourceReference> references)
    {
        _GlobalStyleDictionaries.AddRange(references);
        return this;
    }

    /// <summary>
    /// Each piece is optional: a whitespace-only description is skipped, and tags {"a","b"} produce
    /// &lt;!--TAGS:a;b--&gt;.
    /// </summary>
    protected override void AddMetaInformation(StringBuilder metaInformationBuilder)
    {
        if (!Overridable)
            metaInformationBuilder.AppendLine("<!-- donotoverride -->");

        if (!string.IsNullOrWhiteSpace(Description))
            metaInformationBuilder.AppendFormat("<!--description:{0}-->", Description).AppendLine();

        if (Tags.Count > 0)
            metaInformationBuilder.AppendFormat("<!--TAGS:{0}-->", string.Join(";", Tags)).AppendLine();
    }

    protected override void BeforeBuild()
    {
        BuildResourceDictionaryReference();
        BuildStyleDictionaryReference();
    }

    private void BuildResourceDictionaryReference()
    {
        const string key = "$resource-dictionaries$";
        const string templFormat = "<ResourceInclude Source=\"avares://{0}/{1}\" />";
        BuildReferenceDictionaries(key, templFormat, _GlobalResourceDictionaries);
    }

    private void BuildStyleDictionaryReference()
    {
        const string key = "$style-dictionaries$";
        const string templFormat = "<StyleInclude Source=\"avares://{0}/{1}\" />";
        BuildReferenceDictionaries(key, templFormat, _GlobalStyleDictionaries);
    }

    /// <summary>
    /// Shared by both dictionary kinds; only the placeholder key and the include element differ. An
    /// empty list passes the key to SetEmpty with true instead of writing text. Otherwise every
    /// reference yields one line ending in a newline, so two references give two lines.
    /// </summary>
    private void BuildReferenceDictionaries(string key, string templateFormat, List<ResourceReference> references)
    {
        if (references.Count == 0)
        {
            SetEmpty(key, true);
        }
        else
        {
            var builder = new StringBuilder();
            // Each ResourceReference deconstructs into a prefix, which fills the assembly part of
            // the avares URI, and a path inside that assembly.
            foreach ((string prefix, string path) in references)
            {
                builder.AppendFormat(templateFormat, prefix, path);
                builder.AppendLine();
            }

            var content = builder.ToString();
            SetVariable(key, content, matchCase: false);
        }
    }
}
