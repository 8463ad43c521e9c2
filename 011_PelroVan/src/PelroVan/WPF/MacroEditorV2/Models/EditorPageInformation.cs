/*
 * Serializable page metadata: name, description, export timestamp, and the names of the macro
 * templates and DataKonfigs the page needs.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    /// <summary>
    /// Meta data class used to describe key elements of a editor page.
    /// </summary>
    public class EditorPageInformation
    {
        /// <summary>
        /// Computed on each read: true when Description contains any non-whitespace character. It
        /// is kept out of the JSON.
        /// </summary>
        [JsonIgnore]
        public bool HasDescription => !string.IsNullOrWhiteSpace(this.Description);

        [JsonProperty]
        public System.DateTime ExportCreationDate { get; set; }

        [JsonProperty]
        public string Name { get; set; } = "";

        [JsonProperty]
        public string Description { get; set; } = "";

        [JsonProperty]
        public List<string> RequiredMacroTemplates { get; set; } = [];

        [JsonProperty]
        public List<string> RequiredDatakonfigs { get; set; } = [];
    }
}
