/*
 * Holds one data-konfig node placed on the macro editor canvas: its sName, position, display name,
 * read-only flag, and its input and output IO entries. The constructor fills these from a
 * clsDataKonfig and from sequences of IOItemData. The overrides then hand the dictionary keys to
 * DataItemBase code. Opt-in serialization writes only members marked JsonProperty, so the
 * clsDataKonfig object itself is not persisted.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using Newtonsoft.Json;
using SiMon_Classes;
using SiMon_Common.Models;
using PelroVan.WPF.MacroEditorV2.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Models;

[JsonObject(MemberSerialization = MemberSerialization.OptIn)]
public partial class DataKonfigItemData : DataItemBase, IPlaceableEditorItem
{
    [JsonProperty]
    public string DataKonfigSName { get; set; }

    /// <summary>
    /// This property has no JsonProperty attribute, so it stays null after deserialization. Only
    /// DataKonfigSName survives a save and load.
    /// </summary>
    public clsDataKonfig DataKonfig { get; set; }

    /// <summary>
    /// The dict of inputs, where the key is the ID and the value is the IO name
    /// </summary>
    [JsonProperty]
    public Dictionary<string, string> Inputs { get; set; } = [];
    /// <summary>
    /// The dict of outputs, where the key is the ID and the value is the IO name
    /// </summary>
    [JsonProperty]
    public Dictionary<string, string> Outputs { get; set; } = [];

    /// <summary>
    /// Indicates whether the DK should only be displayed as readonly
    /// </summary>
    [JsonProperty]
    public bool IsReadOnly { get; set; } = false;

    /// <summary>
    /// The toolkit generates a public Coordinates property that raises change notification. The
    /// property: target puts JsonProperty on that generated property so it is serialized.
    /// </summary>
    [ObservableProperty]
    [property: JsonProperty]
    Point2D _Coordinates;

    [ObservableProperty]
    [property: JsonProperty]
    string _DisplayName = "";

    public DataKonfigItemData() { }

    public DataKonfigItemData(
        string id,
        clsDataKonfig datakonfig,
        Point2D coordinates,
        IEnumerable<IOItemData> inputs,
        IEnumerable<IOItemData> outputs,
        string? displayName = null)
    {
        var sName = datakonfig.sName;
        ID = id;
        DataKonfigSName = sName;
        DataKonfig = datakonfig;
        DisplayName = displayName ?? sName;

        Coordinates = coordinates;

        // Only the first element of each sequence is used. If three inputs are passed, Inputs
        // still gets at most one entry.
        var possibleInput = inputs.FirstOrDefault();
        var possibleOutput = outputs.FirstOrDefault();

        if (possibleInput is not null)
        {
            var dataKonfigID = possibleInput.ID;

            if (dataKonfigID is not null)
            {
                // IsReadOnly comes from the first input's IsHidden, and only when that input has a
                // non-null ID. With no usable input it stays false.
                IsReadOnly = possibleInput.IsHidden;
                Inputs.Add(dataKonfigID, possibleInput.IOName);
            }
            else
            {
                System.Diagnostics.Trace.TraceInformation("ID was null, can not add to inputs");
            }
        }

        if (possibleOutput is not null)
        {
            var dataKonfigID = possibleOutput.ID;

            if (dataKonfigID is not null)
            {
                Outputs.Add(dataKonfigID, possibleOutput.IOName);
            }
            else
            {
                System.Diagnostics.Trace.TraceInformation("ID was null, can not add to outputs");
            }
        }
    }

    public override List<string> GetInputIDs()
        => Inputs.Keys.ToList();

    public override List<string> GetOutputIDs()
        => Outputs.Keys.ToList();

    protected override string GetDescription()
        => "DataKonfig: " + DataKonfigSName;

    /// <summary>
    /// A blank filter or a lone asterisk matches every item. Otherwise the filter must occur in
    /// DataKonfigSName, ignoring case, so "temp" matches "Room_TEMP_1". A null DataKonfigSName
    /// never matches a non-blank filter.
    /// </summary>
    public bool DoesFilterStringMatch(string filter)
    {
        if (string.IsNullOrWhiteSpace(filter))
            return true;

        if (filter.Equals("*"))
            return true;

        if (DataKonfigSName?.Contains(filter, StringComparison.InvariantCultureIgnoreCase) ?? false)
            return true;

        return false;
    }
}
