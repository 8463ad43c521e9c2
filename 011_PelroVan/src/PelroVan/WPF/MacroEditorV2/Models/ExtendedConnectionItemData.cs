/*
 * Serialized extra data for one connection, keyed by ID: a smart-line flag and a list of 2D
 * points. Opt-in serialization writes only the JsonProperty members.
 */
using Newtonsoft.Json;
using SiMon_Common.Models;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    [JsonObject(MemberSerialization.OptIn)]
    public class ExtendedConnectionItemData : DataItemBase
    {
        [JsonProperty]
        public bool UsesSmartLines { get; set; }

        [JsonProperty]
        public List<Point2D> Points { get; set; } = [];

        public ExtendedConnectionItemData()
        {

        }

        public ExtendedConnectionItemData(string id)
        {
            this.ID = id;
        }

        protected override string GetDescription()
        {
            // Example: an ID of "c1" gives "Extended connection data for id c1".
            return "Extended connection data for id " + this.ID;
        }
    }
}
