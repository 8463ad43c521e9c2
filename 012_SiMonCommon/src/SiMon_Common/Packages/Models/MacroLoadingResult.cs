/*
 * Declares one named subclass of the generic entry/result pair for each kind of package content
 * that gets loaded, such as macros, macro templates, common macro code, schemas for three UI
 * frameworks, images and macro editor pages. The subclasses add no members. They only fix the two
 * type arguments, so each pairing can be named and matched as its own type.
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.Models;

/// <summary>
/// Pairs a macro configuration entry with the macro object loaded from it. Deconstruction and both
/// properties come from the generic base.
/// </summary>
public class MacroLoadingResult(PMmacroEntry entry, clsMacro result) :
    LoadingResult<PMmacroEntry, clsMacro>(entry, result)
{
}

public class MacroTemplateLoadingResult(PMmacroTemplateEntry entry, clsMacroVorlage result) :
    LoadingResult<PMmacroTemplateEntry, clsMacroVorlage>(entry, result)
{
}

public class CommonMacroCodeLoadingResult(PMallgMacroCodeEntry entry, clsCommonMacroCode result)
    : LoadingResult<PMallgMacroCodeEntry, clsCommonMacroCode>(entry, result)
{
}

public class WpfSchemaLoadingResult(PMxamlEntry entry, clsSchemaXAML result) :
    LoadingResult<PMxamlEntry, clsSchemaXAML>(entry, result)
{
}

/// <summary>
/// Uses the same entry and result types as the Xamarin resource pairing below, so only the class
/// itself tells a WPF resource apart from a Xamarin one.
/// </summary>
public class WpfResourceLoadingResult(PMxamlStyleEntry entry, clsSchemaXAML result) :
    LoadingResult<PMxamlStyleEntry, clsSchemaXAML>(entry, result)
{ 
}

public class AvaloniaSchemaLoadingResult(PMAvaloniaSchemaEntry entry, clsSchemaXAML result) :
    LoadingResult<PMAvaloniaSchemaEntry, clsSchemaXAML>(entry, result)
{
}
public class AvaloniaResourceLoadingResult(PMAvaloniaResourceEntry entry, clsSchemaXAML result) :
    LoadingResult<PMAvaloniaResourceEntry, clsSchemaXAML>(entry, result)
{ 
}
public class AvaloniaStyleLoadingResult(PMAvaloniaStyleEntry entry, clsSchemaXAML result) :
    LoadingResult<PMAvaloniaStyleEntry, clsSchemaXAML>(entry, result)
{ 
}

public class XamarinSchemaLoadingResult(PMxamarinEntry entry, clsSchemaXAML result) :
    LoadingResult<PMxamarinEntry, clsSchemaXAML>(entry, result)
{
}

/// <summary>
/// Shares PMxamlStyleEntry with the WPF resource pairing, so type checks on the class are the only
/// way to tell the two apart.
/// </summary>
public class XamarinResourceLoadingResult(PMxamlStyleEntry entry, clsSchemaXAML result) :
    LoadingResult<PMxamlStyleEntry, clsSchemaXAML>(entry, result)
{ 
}

public class ImageLoadingResult(PMimageEntry entry, clsBilder result) :
    LoadingResult<PMimageEntry, clsBilder>(entry, result)
{
}

/// <summary>
/// The result is the editor page export model from the macro editor library, not one of the
/// SiMon_Classes types that the other pairings use.
/// </summary>
public class MacroEditorPageLoadingResult(PMmacroEditorPageEntry entry, PelroVan.WPF.MacroEditorV2.Models.EditorPageExport result)
    : LoadingResult<PMmacroEditorPageEntry, PelroVan.WPF.MacroEditorV2.Models.EditorPageExport>(entry, result)
{
}
