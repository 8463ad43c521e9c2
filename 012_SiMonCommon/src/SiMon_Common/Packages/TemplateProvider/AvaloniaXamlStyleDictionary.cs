/*
 * Provides the Avalonia style dictionary template: resource StyleDictionary.axaml in the
 * "Avalonia" folder, identifier "avalonia.dictionary.styles", extension axaml.
 */
using SiMon_Classes;


namespace SiMon_Common.Packages.TemplateProvider
{
    internal class AvaloniaXamlStyleDictionary : AbstractSingleTemplateProvider
    {
        private const string _FileExtension = "axaml";
        private const string _ResourceName = "StyleDictionary.axaml";
        private static readonly TemplateResourceData _ResourceData = new("avalonia.dictionary.styles", _ResourceName, ["Avalonia"], _FileExtension);
        public AvaloniaXamlStyleDictionary(IExtendedLogger logger) : base(logger, _ResourceData)
        { }
    }
}
