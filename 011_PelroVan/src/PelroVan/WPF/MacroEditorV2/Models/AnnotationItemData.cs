/*
 * Serializable editor item that places a text annotation at a 2D point, with optional size, font
 * and colour settings. Because of the OptIn mode, only members marked JsonProperty are written to
 * JSON. The generated AnnotationString and Coordinates properties raise change notifications,
 * while the styling values are plain auto-properties.
 */
using System.ComponentModel;
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Common.Models;
using SiMon_Classes;
using Newtonsoft.Json;

namespace PelroVan.WPF.MacroEditorV2.Models;

[JsonObject(MemberSerialization.OptIn)]
public partial class AnnotationItemData : DataItemBase, Interfaces.IPlaceableEditorItem
{
    /// <summary>
    /// The source generator creates the AnnotationString property, and the property: target moves
    /// JsonProperty onto that generated property so OptIn serialization includes it.
    /// </summary>
    [ObservableProperty]
    [property: JsonProperty]
    private string _AnnotationString = null!;

    [ObservableProperty]
    [property: JsonProperty]
    private Point2D _Coordinates;

    [JsonProperty(DefaultValueHandling = DefaultValueHandling.Ignore)]
    [DefaultValue(null)]
    public double HeightValue { get; set; }

    [JsonProperty(DefaultValueHandling = DefaultValueHandling.Ignore)]
    [DefaultValue(null)]
    public double WidthValue { get; set; }

    [JsonConverter(typeof(CommonFontWeightJsonConverter))]
    [JsonProperty(DefaultValueHandling = DefaultValueHandling.Ignore)]
    [DefaultValue(null)]
    public CommonFontWeight FontWeight { get; set; }

    /// <summary>
    /// Starts at 12 rather than 0 when neither the caller nor the JSON sets it.
    /// </summary>
    [JsonProperty(DefaultValueHandling = DefaultValueHandling.Ignore)]
    [DefaultValue(null)]
    public double FontSize { get; set; } = 12D;

    [JsonProperty(DefaultValueHandling = DefaultValueHandling.Ignore)]
    [DefaultValue(null)]
    public string ForegroundColor { get; set; } = string.Empty;

    [JsonProperty(DefaultValueHandling = DefaultValueHandling.Ignore)]
    [DefaultValue(null)]
    public string BackgroundColor { get; set; } = string.Empty;

    public AnnotationItemData() {}

    public AnnotationItemData(string id, string annotation, Point2D coordinates, double heightValue, double widthValue)
    {
        ID = id;
        AnnotationString = annotation;
        Coordinates = coordinates;
        HeightValue = heightValue;
        WidthValue = widthValue;
    }

    protected override string GetDescription()
    {
        return "Annotation: " + AnnotationString.Truncate(20, "..");
    }
}
