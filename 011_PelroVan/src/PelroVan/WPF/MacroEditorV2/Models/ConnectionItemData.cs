/*
 * Serializable link between two editor items, identified by InputID and OutputID, whose
 * description names both IDs. It keeps the base GetInputIDs and GetOutputIDs, so both return empty
 * lists.
 */
using Newtonsoft.Json;

namespace PelroVan.WPF.MacroEditorV2.Models;

[JsonObject(MemberSerialization.OptIn)]
public class ConnectionItemData : DataItemBase
{
    [JsonProperty] public string InputID { get; set; } = null!;

    [JsonProperty] public string OutputID { get; set; } = null!;

    public ConnectionItemData()
    {
    }

    public ConnectionItemData(string id, string inputID, string outputID)
    {
        ID = id;
        InputID = inputID;
        OutputID = outputID;
    }

    protected override string GetDescription()
    {
        return $"Connection between input {InputID} and output {OutputID}";
    }
}
