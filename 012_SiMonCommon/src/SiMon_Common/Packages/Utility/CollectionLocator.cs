/*
 * Maps a PackageContentType value to the matching entry collection on a clsPaketBeschreibung
 * package description, so callers can handle every content kind through one switch instead of
 * naming each property. The non-generic method returns the collection as PMEntryBase entries, and
 * the generic method casts the same collection to the caller's entry type. Both throw
 * InvalidOperationException for any enum value that has no branch.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Enums;

namespace SiMon_Common.Packages.Utility;

internal static class CollectionLocator
{
    /// <summary>
    /// The property is returned as it is; no null check is made, so a null collection on infoItem
    /// comes back as null.
    /// </summary>
    public static IEnumerable<PMEntryBase> GetContent(clsPaketBeschreibung infoItem, PackageContentType contentType)
    {
        return contentType switch
        {
            PackageContentType.Macro => infoItem.Macros,
            PackageContentType.MacroTemplate => infoItem.MacroTemplates,
            PackageContentType.CommonMacroCode => infoItem.allgMacroCode,
            PackageContentType.WpfSchema => infoItem.XAMLS,
            PackageContentType.WpfStyle => infoItem.XAMLstyles,
            PackageContentType.XamarinSchema => infoItem.XAMARIN,
            PackageContentType.XamarinStyle => infoItem.XAMARINstyles,
            PackageContentType.AvaloniaSchema => infoItem.AvaloniaXamls,
            PackageContentType.AvaloniaResource => infoItem.AvaloniaResources,
            PackageContentType.AvaloniaStyle => infoItem.AvaloniaStyles,
            PackageContentType.MacroEditorPage => infoItem.MacroEditorPages,
            PackageContentType.Image => infoItem.Images,
            PackageContentType.MarkdownFile => infoItem.MarkdownEntries,
            _ => throw new InvalidOperationException($"Unsupported content type: {contentType}")
        };
    }

    /// <summary>
    /// Each cast is checked at run time. Through covariance it succeeds when the collection's
    /// actual type is an IEnumerable of TEntry or of a type derived from TEntry. It throws
    /// InvalidCastException otherwise, for example when TEntry names a different entry class than
    /// the one the requested content type stores. A null collection passes the cast and is returned
    /// as null.
    /// </summary>
    public static IEnumerable<TEntry> GetContent<TEntry>(clsPaketBeschreibung infoItem, PackageContentType contentType) where TEntry : PMEntryBase
    {
        return contentType switch
        {
            PackageContentType.Macro => (IEnumerable<TEntry>)infoItem.Macros,
            PackageContentType.MacroTemplate => (IEnumerable<TEntry>)infoItem.MacroTemplates,
            PackageContentType.CommonMacroCode => (IEnumerable<TEntry>)infoItem.allgMacroCode,
            PackageContentType.WpfSchema => (IEnumerable<TEntry>)infoItem.XAMLS,
            PackageContentType.WpfStyle => (IEnumerable<TEntry>)infoItem.XAMLstyles,
            PackageContentType.XamarinSchema => (IEnumerable<TEntry>)infoItem.XAMARIN,
            PackageContentType.XamarinStyle => (IEnumerable<TEntry>)infoItem.XAMARINstyles,
            PackageContentType.AvaloniaSchema => (IEnumerable<TEntry>)infoItem.AvaloniaXamls,
            PackageContentType.AvaloniaResource => (IEnumerable<TEntry>)infoItem.AvaloniaResources,
            PackageContentType.AvaloniaStyle => (IEnumerable<TEntry>)infoItem.AvaloniaStyles,
            PackageContentType.MacroEditorPage => (IEnumerable<TEntry>)infoItem.MacroEditorPages,
            PackageContentType.Image => (IEnumerable<TEntry>)infoItem.Images,
            PackageContentType.MarkdownFile => (IEnumerable<TEntry>)infoItem.MarkdownEntries,
            _ => throw new InvalidOperationException($"Unsupported content type: {contentType}")
        };
    }
}
