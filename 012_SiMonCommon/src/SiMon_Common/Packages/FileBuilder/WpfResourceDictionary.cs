/*
 * Selects the "wpf.dictionary.resources" templates and offers one setter, which supplies the
 * "$file-content$" placeholder through the base SetVariable.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Templates;

namespace SiMon_Common.Packages.FileBuilder;

public class WpfResourceDictionary(
    ITemplateProviderFactory templateProviderFactory,
    IExtendedLogger logger)
    : AbstractTemplateFileBuilder<WpfResourceDictionary>(templateProviderFactory, logger)
{
    protected override string GetTemplatesIdentifier() => "wpf.dictionary.resources";

    public WpfResourceDictionary SetFileContent(string value) => SetVariable("$file-content$", value);
}
