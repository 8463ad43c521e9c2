/*
 * Editor options; Default is one shared instance with eraser mode on and public setters, so
 * changes reach every reader.
 */
namespace PelroVan.WPF.MacroEditorV2.Models
{
    public class MacroEditorSettings
    {
        public static MacroEditorSettings Default { get; } = new MacroEditorSettings()
        {
            EnableEraserMode = true
        };

        public bool EnableEraserMode { get; set; }
    }
}
