/*
 * Produces a WPF user control from the "wpf.usercontrol" templates. Setters fill the namespace,
 * item name and content placeholders. Referenced resource dictionaries collect in a list, and the
 * BeforeBuild hook turns them into pack-URI ResourceDictionary lines for the
 * "$resource-dictionaries$" placeholder. Meta information is written as XAML comments.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Templates;
using System.Collections.Generic;
using System.Text;

namespace SiMon_Common.Packages.FileBuilder;

public class WpfUserControl : AbstractTemplateFileBuilder<WpfUserControl>
{
    private static readonly string _XamlResourceTemplateFormat = "<ResourceDictionary Source=\"pack://application:,,,/{0};component/{1}\" />";
    /// <summary>
    /// Keeps insertion order and keeps duplicates. Nothing here clears the list, so its entries
    /// stay for later builds.
    /// </summary>
    private readonly List<ResourceReference> _GlobalResourceDictionaries = [];

    public WpfUserControl(
        ITemplateProviderFactory templateProviderFactory,
        IExtendedLogger logger)
        : base(templateProviderFactory, logger)
    {
    }

    protected override string GetTemplatesIdentifier() => "wpf.usercontrol";

    public WpfUserControl SetDefaultNamespace(string value) => SetVariable("$defaultnamespace$", value);

    public WpfUserControl SetSafeItemRootName(string value) => SetVariable("$safeitemrootname$", value);

    public WpfUserControl SetFileContent(string value) => SetVariable("$file-content$", value);

    public WpfUserControl AddGlobalResourceDictionary(ResourceReference reference)
    {
        _GlobalResourceDictionaries.Add(reference);
        return this;
    }

    public WpfUserControl AddGlobalResourceDictionaries(IEnumerable<ResourceReference> references)
    {
        _GlobalResourceDictionaries.AddRange(references);
        return this;
    }

    protected override void AddMetaInformation(StringBuilder metaInformationBuilder)
    {
        if (!Overridable)
            metaInformationBuilder.AppendLine("<!-- donotoverride -->");

        if (!string.IsNullOrWhiteSpace(Description))
            metaInformationBuilder.AppendFormat("<!--description:{0}-->", Description).AppendLine();

        // Example: tags ["a", "b"] are written as <!--TAGS:a;b-->.
        if (Tags.Count > 0)
            metaInformationBuilder.AppendFormat("<!--TAGS:{0}-->", string.Join(";", Tags)).AppendLine();
    }

    protected override void BeforeBuild()
    {
        BuildResourceDictionaries();
    }

    private void BuildResourceDictionaries()
    {
        string variableName = "$resource-dictionaries$";

        if (_GlobalResourceDictionaries.Count == 0)
        {
            // With no references, the placeholder goes to SetEmpty instead and no markup is
            // generated.
            SetEmpty(variableName, true);
            return;
        }

        StringBuilder builder = new();

        // Deconstruction follows the record's positional order, PackageName then
        // RelativePathToResource, which matches the {0} and {1} slots of the format.
        foreach (var (packageName, pathToResource) in _GlobalResourceDictionaries)
        {
            builder.AppendFormat(_XamlResourceTemplateFormat, packageName, pathToResource);
            builder.AppendLine();
        }

        string replacements = builder.ToString();

        SetVariable(variableName, replacements);
    }
}
