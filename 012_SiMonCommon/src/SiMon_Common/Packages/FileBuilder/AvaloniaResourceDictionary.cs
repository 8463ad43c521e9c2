/*
 * Fills the "avalonia.dictionary.resources" template; its only variable here is $file-content$,
 * replaced case-insensitively with whatever text the caller passes to SetFileContent.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Templates;

namespace SiMon_Common.Packages.FileBuilder;

public class AvaloniaResourceDictionary : AbstractTemplateFileBuilder<AvaloniaResourceDictionary>
{
    public AvaloniaResourceDictionary(ITemplateProviderFactory templateProviderFactory, IExtendedLogger logger) :
        base(templateProviderFactory, logger)
    {
    }

    protected override string GetTemplatesIdentifier() => "avalonia.dictionary.resources";
    public AvaloniaResourceDictionary SetFileContent(string value) => SetVariable("$file-content$", value, matchCase: false);
}
