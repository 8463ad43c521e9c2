/*
 * Provides the macro template file: resource MacroTemplate.vb in the "Code" folder, identifier
 * "codelibrary.macrotemplate", output extension vb.
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.TemplateProvider
{
    internal class MacroTemplate : AbstractSingleTemplateProvider
    {
        private const string _FileExtension = "vb";
        private const string _ResourceName = "MacroTemplate.vb";
        private static readonly TemplateResourceData _ResourceData = new("codelibrary.macrotemplate", _ResourceName, ["Code"], _FileExtension);
        public MacroTemplate(IExtendedLogger logger) : base(logger, _ResourceData)
        { }
    }
}
