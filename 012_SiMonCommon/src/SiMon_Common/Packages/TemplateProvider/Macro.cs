/*
 * Provides the macro template: resource Macro.vb in the "Code" folder, identifier
 * "codelibrary.macro", output extension vb.
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.TemplateProvider
{
    internal class Macro : AbstractSingleTemplateProvider
    {
        private const string _FileExtension = "vb";
        private const string _ResourceName = "Macro.vb";
        private static readonly TemplateResourceData _ResourceData = new("codelibrary.macro", _ResourceName, ["Code"], _FileExtension);
        public Macro(IExtendedLogger logger) : base(logger, _ResourceData)
        { }
    }
}
