/*
 * Finds where cached editor macros are located. It can return all locations at once, the macros
 * that have no location, the macros found at several locations together with those locations, or
 * the plain collection of locations.
 */
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Models;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    public interface IEditorItemFinderService
    {
        Task<EditorItemFinderResult> FindLocations();
        Task<List<EditorMacro>> FindCachedMacrosWithoutLocation();
        Task<Dictionary<EditorMacro, List<MacroLocation>>> FindCachedMacrosWithMultipleLocations();
        Task<ICollection<MacroLocation>> FindCachedMacroLocations();
    }
}
