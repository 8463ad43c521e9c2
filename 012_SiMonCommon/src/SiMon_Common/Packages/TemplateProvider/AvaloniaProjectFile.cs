/*
 * Provides the Avalonia project file template: resource PackageProjectFile.csproj from the
 * "Avalonia" folder, under identifier "avalonia.project".
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.TemplateProvider
{
    internal class AvaloniaProjectFile : AbstractSingleTemplateProvider
    {
        private const string _PackageProjectFileExtension = "csproj";
        private const string _PackageProjectFileName = "PackageProjectFile.csproj";
        /// <summary>
        /// The extension is given without a leading dot, which matches the other providers.
        /// </summary>
        private static readonly TemplateResourceData _ResourceData = new("avalonia.project", _PackageProjectFileName, ["Avalonia"], _PackageProjectFileExtension);
        public AvaloniaProjectFile(IExtendedLogger logger) : base(logger, _ResourceData)
        { }
    }
}
