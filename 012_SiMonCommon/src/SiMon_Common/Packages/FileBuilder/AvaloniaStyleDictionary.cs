/*
 * Fills the "avalonia.dictionary.styles" template, the same identifier the merged styles builder
 * uses, but here $file-content$ comes entirely from the caller's SetFileContent text.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Templates;

namespace SiMon_Common.Packages.FileBuilder;

public class AvaloniaStyleDictionary : AbstractTemplateFileBuilder<AvaloniaStyleDictionary>
{
    public AvaloniaStyleDictionary(ITemplateProviderFactory templateProviderFactory, IExtendedLogger logger) :
        base(templateProviderFactory, logger)
    {
    }

    protected override string GetTemplatesIdentifier() => "avalonia.dictionary.styles";
    public AvaloniaStyleDictionary SetFileContent(string value) => SetVariable("$file-content$", value, matchCase: false);
}
