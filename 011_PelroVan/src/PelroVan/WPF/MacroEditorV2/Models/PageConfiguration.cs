/*
 * Wraps the editor pages in a list stored under the JSON key "Pages".
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    [JsonObject]
    public class PageConfiguration
    {
        [JsonProperty("Pages")] public List<EditorPage> Pages { get; set; } = new();
    }
}
