/*
 * Provides the WPF resource dictionary template: resource ResourceDictionary.xaml in the "Wpf"
 * folder, output extension xaml.
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.TemplateProvider
{
    internal class WpfResourceDictionary : AbstractSingleTemplateProvider
    {
        private const string _FileExtension = "xaml";
        private const string _ResourceName = "ResourceDictionary.xaml";
        private static readonly TemplateResourceData _ResourceData = new("wpf.dictionary.resources", _ResourceName, ["Wpf"], _FileExtension);
        public WpfResourceDictionary(IExtendedLogger logger) : base(logger, _ResourceData)
        { }
    }
}
