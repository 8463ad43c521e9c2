/*
 * Lists the kinds of configuration problems the editor can report, each with its display text in a
 * Description attribute.
 */
using System.ComponentModel;

namespace PelroVan.WPF.MacroEditorV2.Enums
{
    public enum ConfigurationIssueType : int
    {
        [Description("Datakonfig already exists")]
        DataKonfigExists = 0,
        [Description("Required input is missing connection")]
        RequiredInputMissingConnection = 1,
        [Description("Same macro instance on the same page")]
        SameMacroInstanceOnSamePage = 2
    }
}
