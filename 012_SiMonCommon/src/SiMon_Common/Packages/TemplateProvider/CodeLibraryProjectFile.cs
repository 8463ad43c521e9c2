/*
 * Provides the code library project file template: resource PackageCodeLibraryProjectFile.vbproj
 * in the "Code" folder, output extension vbproj.
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.TemplateProvider
{
    internal class CodeLibraryProjectFile : AbstractSingleTemplateProvider
    {
        private const string _FileExtension = "vbproj";
        private const string _ResourceName = "PackageCodeLibraryProjectFile.vbproj";
        private static readonly TemplateResourceData _ResourceData = new("codelibrary.project", _ResourceName, ["Code"], _FileExtension);
        public CodeLibraryProjectFile(IExtendedLogger logger) : base(logger, _ResourceData)
        { }
    }
}
