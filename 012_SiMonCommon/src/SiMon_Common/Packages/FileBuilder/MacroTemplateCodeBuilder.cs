/*
 * Fills the "codelibrary.macrotemplate" template with a class name and content, and takes the
 * Imports block for $namespaces$ from the VB base builder.
 */
using System.Text;
using SiMon_Classes;
using SiMon_Common.Interfaces.Templates;

namespace SiMon_Common.Packages.FileBuilder;

public class MacroTemplateCodeBuilder : AbstractVbCodeTemplateFileBuilder<MacroTemplateCodeBuilder>
{
    public MacroTemplateCodeBuilder(ITemplateProviderFactory templateProviderFactory, IExtendedLogger logger) :
        base(templateProviderFactory, logger)
    {
    }

    protected override string GetTemplatesIdentifier() => "codelibrary.macrotemplate";

    public MacroTemplateCodeBuilder SetFileContent(string value) => SetVariable("$file-content$", value, matchCase: false);
    public MacroTemplateCodeBuilder SetClassName(string value) => SetVariable("$class-name$", value, matchCase: false);

    /// <summary>
    /// The marker is a VB comment line, written only when the builder is not overridable; no
    /// description or tags are added, unlike the Avalonia user control.
    /// </summary>
    protected override void AddMetaInformation(StringBuilder metaInformationBuilder)
    {
        if (!Overridable)
            metaInformationBuilder.AppendLine("' donotoverride");
    }
}
