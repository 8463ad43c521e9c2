/*
 * Holds observable display state for one macro: its names and code, nullable references to the
 * macro and its template, and flags for existence and activity. The toolkit generates change
 * notifications for each property so bound views update.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    public partial class MacroDisplayHelper : ItemDisplayHelper
    {
        [ObservableProperty] public partial string SName { get; set; } = string.Empty;
        [ObservableProperty] public partial string TemplateSName { get; set; } = string.Empty;
        [ObservableProperty] public partial string Code { get; set; } = string.Empty;

        [ObservableProperty] public partial clsMacro? Macro { get; set; } = null;
        [ObservableProperty] public partial clsMacroVorlage? Template { get; set; } = null;
        [ObservableProperty] public partial bool MacroExists { get; set; } = false;
        [ObservableProperty] public partial bool MacroTemplateExists { get; set; } = false;
        [ObservableProperty] public partial bool IsActive { get; set; } = false;
    }
}
