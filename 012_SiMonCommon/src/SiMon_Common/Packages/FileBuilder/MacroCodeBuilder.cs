/*
 * Fills the "codelibrary.macro" template with a class name and content, and takes its Imports
 * header from the VB base builder.
 */
using System.Text;
using SiMon_Classes;
using SiMon_Common.Interfaces.Templates;

namespace SiMon_Common.Packages.FileBuilder;

public class MacroCodeBuilder : AbstractVbCodeTemplateFileBuilder<MacroCodeBuilder>
{
    public MacroCodeBuilder(ITemplateProviderFactory templateProviderFactory, IExtendedLogger logger) :
        base(templateProviderFactory, logger)
    {
    }

    protected override string GetTemplatesIdentifier() => "codelibrary.macro";

    public MacroCodeBuilder SetFileContent(string value) => SetVariable("$file-content$", value, matchCase: false);
    public MacroCodeBuilder SetClassName(string value) => SetVariable("$class-name$", value, matchCase: false);

    /// <summary>
    /// Writes only the "' donotoverride" marker, and only when the builder is not overridable. The
    /// apostrophe makes it a VB comment, so it cannot affect the compiled code; description and
    /// tags are never written here.
    /// </summary>
    protected override void AddMetaInformation(StringBuilder metaInformationBuilder)
    {
        if (!Overridable)
            metaInformationBuilder.AppendLine("' donotoverride");
    }
}
