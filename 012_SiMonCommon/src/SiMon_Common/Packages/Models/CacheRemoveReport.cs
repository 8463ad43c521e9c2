/*
 * Holds one removal report per kind of cached package content, such as macros, schemas, resources,
 * styles, editor pages and images. Each report is created with the object and is get-only, so
 * callers fill the existing instances instead of replacing them.
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.Models;
public class CacheRemoveReport
{
    public RemoveReport<PMmacroEntry> Macros { get; } = new();
    public RemoveReport<PMmacroTemplateEntry> MacroTemplates { get; } = new();
    public RemoveReport<PMxamlEntry> WpfSchemas { get; } = new();
    public RemoveReport<PMxamarinEntry> XamarinSchemas { get; } = new();
    public RemoveReport<PMAvaloniaSchemaEntry> AvaloniaSchemas { get; } = new();
    public RemoveReport<PMallgMacroCodeEntry> CommonMacroCode { get; } = new();
    public RemoveReport<PMxamlStyleEntry> WpfResources { get; } = new();
    public RemoveReport<PMxamarinStyleEntry> XamarinResources { get; } = new();
    public RemoveReport<PMAvaloniaResourceEntry> AvaloniaResources { get; } = new();
    public RemoveReport<PMAvaloniaStyleEntry> AvaloniaStyles { get; } = new();
    public RemoveReport<PMmacroEditorPageEntry> MacroEditorPages { get; } = new();
    public RemoveReport<PMimageEntry> Images { get; } = new();
}
