/*
 * Fills the "codelibrary.commonmacrocode" template with a class name and content. Its Imports
 * header in $namespaces$ comes from the VB base builder's BeforeBuild, and unlike the macro
 * builders it adds no meta information of its own.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Templates;

namespace SiMon_Common.Packages.FileBuilder;

public class CommonMacroCodeBuilder : AbstractVbCodeTemplateFileBuilder<CommonMacroCodeBuilder>
{
    public CommonMacroCodeBuilder(ITemplateProviderFactory templateProviderFactory, IExtendedLogger logger) :
        base(templateProviderFactory, logger)
    {
    }

    protected override string GetTemplatesIdentifier() => "codelibrary.commonmacrocode";

    public CommonMacroCodeBuilder SetFileContent(string value) => SetVariable("$file-content$", value, matchCase: false);
    public CommonMacroCodeBuilder SetClassName(string value) => SetVariable("$class-name$", value, matchCase: false);
}
