/*
 * Provides the common macro code template: resource CommonMacroCode.vb in the "Code" folder,
 * identifier "codelibrary.commonmacrocode", output extension vb.
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.TemplateProvider
{
    internal class CommonMacroCode : AbstractSingleTemplateProvider
    {
        private const string _FileExtension = "vb";
        private const string _ResourceName = "CommonMacroCode.vb";
        private static readonly TemplateResourceData _ResourceData = new("codelibrary.commonmacrocode", _ResourceName, ["Code"], _FileExtension);
        public CommonMacroCode(IExtendedLogger logger) : base(logger, _ResourceData)
        { }
    }
}
