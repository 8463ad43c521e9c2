/*
 * Provides the Avalonia merged resources dictionary template: resource
 * MergedResourcesDictionary.axaml from the "Avalonia" folder, output extension axaml.
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.TemplateProvider
{
    internal class AvaloniaXamlMergedResourcesDictionary : AbstractSingleTemplateProvider
    {
        private const string _FileExtension = "axaml";
        private const string _ResourceName = "MergedResourcesDictionary.axaml";
        private static readonly TemplateResourceData _ResourceData = new("avalonia.dictionary.mergedresources", _ResourceName, ["Avalonia"], _FileExtension);
        public AvaloniaXamlMergedResourcesDictionary(IExtendedLogger logger) : base(logger, _ResourceData)
        { }

    }
}
