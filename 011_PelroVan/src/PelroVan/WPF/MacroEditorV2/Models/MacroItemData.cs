/*
 * Represents a macro placed in the editor, with template and macro names, a display name,
 * coordinates and maps from IO IDs to IO names. Because serialization is opt-in, only members
 * marked JsonProperty are saved; CopiedFrom is not. The full constructor fills both maps from
 * IOItemData, skipping entries without an ID, and DoesFilterStringMatch decides whether a search
 * text selects this macro. Two records bundle a template with per-page counts and a limit, and
 * locate a macro by page and item cache.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using Newtonsoft.Json;
using SiMon_Classes;
using SiMon_Common.Models;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    [DebuggerDisplay("{MacroSName} based on {MacroTemplateSName}, ID: {ID}")]
    [JsonObject(MemberSerialization.OptIn)]
    public partial class MacroItemData : DataItemBase, IPlaceableEditorItem
    {
        [ObservableProperty, JsonProperty] public partial string MacroTemplateSName { get; set; } = "";
        [ObservableProperty, JsonProperty] public partial string MacroSName { get; set; } = "";
        [ObservableProperty, JsonProperty] public partial string DisplayName { get; set; } = "";

        /// <summary>
        /// Keys are IO item IDs and values their IO names; GetInputIDs and GetOutputIDs return only
        /// the keys.
        /// </summary>
        [JsonProperty] public Dictionary<string, string> Inputs { get; set; } = new ();
        [JsonProperty] public Dictionary<string, string> Outputs { get; set; } = new ();
        [ObservableProperty, JsonProperty] public partial Point2D Coordinates { get; set; }
        [ObservableProperty] public partial object? CopiedFrom { get; set; } = null;

        /// <summary>
        /// Json.NET can build instances through this constructor and then fill the opted-in
        /// properties.
        /// </summary>
        public MacroItemData() { }
        public MacroItemData(string id, string macroTemplateSName, string macroSName, string displayName, IEnumerable<IOItemData> inputs,
            IEnumerable<IOItemData> outputs, Point2D coordinates, object? copiedFrom = null)
        {
            ID = id;
            MacroTemplateSName = macroTemplateSName;
            MacroSName = macroSName;
            DisplayName = displayName;
            Coordinates = coordinates;
            CopiedFrom = copiedFrom;

            foreach (var input in inputs)
            {
                string? ioID = input.ID;
                if (ioID is null)
                {
                    Trace.TraceInformation("ID was null, can not add to inputs");
                    continue;
                }
                // Dictionary.Add throws on a repeated key, so two inputs sharing an ID stop the
                // constructor.
                Inputs.Add(ioID, input.IOName);
            }

            foreach (var output in outputs)
            {
                string? ioID = output.ID;
                if (ioID is null)
                {
                    Trace.TraceInformation("ID was null, can not add to outputs");
                    continue;
                }
                Outputs.Add(ioID, output.IOName);
            }
        }

        /// <summary>
        /// Each call returns a new list, so callers may change it without touching the map.
        /// </summary>
        public override List<string> GetInputIDs() => Inputs.Keys.ToList();
        public override List<string> GetOutputIDs() => Outputs.Keys.ToList();

        protected override string GetDescription()
        {
            // A blank MacroSName shows as "<no name>", e.g. "Macro: <no name> using template T1".
            var displayName = String.IsNullOrWhiteSpace(MacroSName) ? "<no name>" : MacroSName;
            return $"Macro: {displayName} using template {MacroTemplateSName}";
        }

        /// <summary>
        /// A blank filter or "*" matches everything. Template and display names are compared
        /// ignoring case, but IO names use a case-sensitive Contains, so "temp" matches template
        /// "Temperature" yet not an input named "Temp1". MacroSName is not checked.
        /// </summary>
        public bool DoesFilterStringMatch(string filter)
        {
            if (string.IsNullOrWhiteSpace(filter))
                return true;
            else if (filter.Equals("*"))
                return true;
            else if (MacroTemplateSName.Contains(filter, StringComparison.InvariantCultureIgnoreCase))
                return true;
            else if (DisplayName?.Contains(filter, StringComparison.InvariantCultureIgnoreCase) ?? false)
                return true;

            var inputs = Inputs.Values.ToList();
            if (inputs.Exists(x => x?.Contains(filter) ?? false))
                return true;

            var outputs = Outputs.Values.ToList();
            if (outputs.Exists(x => x?.Contains(filter) ?? false))
                return true;

            return false;
        }
    }

    public record MacroLimitData(clsMacroVorlage Template, Dictionary<EditorPageWrapper, int> PagesAndCounts, int Limit);
    public record MacroLocation(string SName, EditorMacro Macro, EditorItemCache ItemCache, EditorPage Page)
    {
        /// <summary>
        /// Takes SName from macro.Macro.sName; note that page comes before itemCache here but after
        /// it in the primary constructor.
        /// </summary>
        public MacroLocation(EditorMacro macro, EditorPage page, EditorItemCache itemCache) : 
            this(macro.Macro.sName, macro, itemCache, page) { }
    }
}
