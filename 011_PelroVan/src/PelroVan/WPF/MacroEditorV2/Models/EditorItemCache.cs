/*
 * Holds six dictionaries of editor items, serialized by Newtonsoft.Json under the key given in
 * each JsonProperty. OnContentUpdated marks the cache as changed and raises ContentUpdated.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Models;

[JsonObject]
public class EditorItemCache : INotifyPropertyChanged, ISavable
{
    [JsonProperty(PropertyName = "Functions")]
    public Dictionary<string, MacroItemData> MacroData { get; set; } = [];

    [JsonProperty(PropertyName = "IO")]
    public Dictionary<string, IOItemData> IOData { get; set; } = [];

    [JsonProperty(PropertyName = "Connections")]
    public Dictionary<string, ConnectionItemData> ConnectionData { get; set; } = [];

    /// <summary>
    /// The JSON key "ConnectionData" belongs to this dictionary. The ConnectionData property is
    /// stored under "Connections", so swapping the two names would load saved data into the wrong
    /// map.
    /// </summary>
    [JsonProperty(PropertyName = "ConnectionData")]
    public Dictionary<string, ExtendedConnectionItemData> ExtendedConnectionData { get; set; } = [];

    [JsonProperty(PropertyName = "Datakonfigs")]
    public Dictionary<string, DataKonfigItemData> DataKonfigData { get; set; } = [];

    [JsonProperty(PropertyName = "Annotations")]
    public Dictionary<string, AnnotationItemData> AnnotationData { get; set; } = [];

    /// <summary>
    /// Both events start with a no-op handler, so raising them with no subscribers does not throw.
    /// </summary>
    public event EventHandler ContentUpdated = (_, _) => { };
    public event PropertyChangedEventHandler PropertyChanged = (_, _) => { };

    /// <summary>
    /// OnContentUpdated sets this to true, and it is not written to JSON. Nothing in this class
    /// sets it back to false.
    /// </summary>
    [JsonIgnore]
    public bool HasUnsavedChanges { get; set; }

    public void OnContentUpdated()
    {
        HasUnsavedChanges = true;
        ContentUpdated?.Invoke(this, EventArgs.Empty);
    }

    public void OnPropertyChanged([CallerMemberName] string property = "")
    {
        PropertyChanged?.Invoke(this, new(property));
    }
}
