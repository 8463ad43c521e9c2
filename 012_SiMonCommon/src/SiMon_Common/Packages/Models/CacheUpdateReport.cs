/*
 * Holds one update report per kind of cached package content. All schema, resource and style
 * categories share the clsSchemaXAML item type. Every report is created up front and is get-only,
 * so callers add to the existing instances.
 */
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Models;

namespace SiMon_Common.Packages.Models;
public class CacheUpdateReport
{
    public UpdateReport<clsMacro> Macros { get; } = new();
    public UpdateReport<clsMacroVorlage> MacroTemplates { get; } = new();
    public UpdateReport<clsSchemaXAML> WpfSchemas { get; } = new();
    public UpdateReport<clsSchemaXAML> XamarinSchemas { get; } = new();
    public UpdateReport<clsSchemaXAML> AvaloniaSchemas { get; } = new();
    public UpdateReport<clsCommonMacroCode> CommonMacroCode { get; } = new();
    public UpdateReport<clsSchemaXAML> WpfResources { get; } = new();
    public UpdateReport<clsSchemaXAML> XamarinResources { get; } = new();
    public UpdateReport<clsSchemaXAML> AvaloniaResources { get; } = new();
    public UpdateReport<clsSchemaXAML> AvaloniaStyles { get; } = new();
    public UpdateReport<EditorPageExport> MacroEditorPages { get; } = new();
    public UpdateReport<clsBilder> Images { get; } = new();
}
