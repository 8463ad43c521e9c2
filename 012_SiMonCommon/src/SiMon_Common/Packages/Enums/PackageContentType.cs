/*
 * Enumerates package content kinds with explicit, contiguous values 0 to 14; reordering the
 * members would not change their numbers.
 */
namespace SiMon_Common.Packages.Enums;

public enum PackageContentType
{
    Macro = 0,
    MacroTemplate = 1,
    CommonMacroCode = 2,
    WpfSchema = 3,
    WpfStyle = 4,
    XamarinSchema = 5,
    XamarinStyle = 6,
    AvaloniaSchema = 7,
    AvaloniaResource = 8,
    AvaloniaMergedResources = 9,
    AvaloniaStyle = 10,
    AvaloniaMergedStyles = 11,
    MacroEditorPage = 12,
    Image = 13,
    MarkdownFile = 14
}
