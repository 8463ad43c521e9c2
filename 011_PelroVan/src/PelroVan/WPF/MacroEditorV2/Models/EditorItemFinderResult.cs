/*
 * Sorts macros into three groups by how many locations each has. HasMacrosOutOfSync is true when
 * any macro has no location or has more than one.
 */
namespace PelroVan.WPF.MacroEditorV2.Models;

public class EditorItemFinderResult
{
    public bool HasMacrosOutOfSync => CachedMacrosWithoutLocation.Count > 0 ||  CachedMacrosWithMultipleLocations.Count > 0;

    public Dictionary<EditorMacro, MacroLocation> CachedMacrosWithSingleLocations { get; init; } = [];
    public List<EditorMacro> CachedMacrosWithoutLocation { get; init; } = [];
    public Dictionary<EditorMacro, List<MacroLocation>> CachedMacrosWithMultipleLocations { get; init; } = [];
}
