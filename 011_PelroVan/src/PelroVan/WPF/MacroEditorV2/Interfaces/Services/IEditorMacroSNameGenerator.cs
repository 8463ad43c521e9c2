using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    /// <summary>
    /// Generates and recognises the snames the editor uses for its macros.
    /// </summary>
    public interface IEditorMacroSNameGenerator
    {
        /// <summary>
        /// Generates a unique name for macros on the page editor. Name is naming convention + page name (this.name) + timestamp.
        /// </summary>
        string GenerateEditorMacroSName(clsMacroVorlage template);

        /// <summary>
        /// Generates a simple sname for trigger macros
        /// </summary>
        string GenerateTriggerMacroSName(string sourceDK, string targetDK);

        /// <summary>
        /// IsEditorMacroSName covers both the regular and the trigger checks below.
        /// </summary>
        bool IsEditorMacroSName(string sname);
        bool IsEditorRegularMacroSName(string sname);
        bool IsEditorTriggerMacroSName(string sname);
    }
}
