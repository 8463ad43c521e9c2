/*
 * Base for editor items, holding a serialized ID and a description that GetDescription recomputes
 * on every read and that is kept out of JSON. The ID-list methods return new empty lists unless
 * overridden.
 */
using System.Collections.Generic;
using CommunityToolkit.Mvvm.ComponentModel;
using Newtonsoft.Json;

namespace PelroVan.WPF.MacroEditorV2.Models;

public abstract class DataItemBase : ObservableObject
{
    [JsonProperty]
    public string ID { get; set; } = null!;
    
    [JsonIgnore]
    public string ItemDescription => GetDescription();
    
    protected abstract string GetDescription();

    public virtual List<string> GetInputIDs() => new();
    public virtual List<string> GetOutputIDs() => new();
}
