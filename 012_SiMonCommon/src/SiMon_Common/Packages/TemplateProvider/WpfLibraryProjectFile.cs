/*
 * Provides the WPF library project file template: resource WpfPackageProjectFile.vbproj in the
 * "Wpf" folder, extension vbproj.
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.TemplateProvider
{
    internal class WpfLibraryProjectFile : AbstractSingleTemplateProvider
    {
        private const string _FileExtension = "vbproj";
        private const string _ResourceName = "WpfPackageProjectFile.vbproj";
        private static readonly TemplateResourceData _ResourceData = new ("wpf.project", _ResourceName, ["Wpf"], _FileExtension);
        public WpfLibraryProjectFile(IExtendedLogger logger) : base(logger, _ResourceData)
        { }
    }
}
