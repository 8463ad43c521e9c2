/*
 * Provides the Avalonia resource dictionary template: resource ResourceDictionary.axaml in the
 * "Avalonia" folder, identifier "avalonia.dictionary.resources".
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.TemplateProvider
{
    internal class AvaloniaXamlResourceDictionary : AbstractSingleTemplateProvider
    {
        private const string _FileExtension = "axaml";
        private const string _ResourceName = "ResourceDictionary.axaml";
        private static readonly TemplateResourceData _ResourceData = new("avalonia.dictionary.resources", _ResourceName, ["Avalonia"], _FileExtension);
        public AvaloniaXamlResourceDictionary(IExtendedLogger logger) : base(logger, _ResourceData)
        { }
    }
}
