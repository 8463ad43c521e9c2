using Newtonsoft.Json;

namespace PelroVan.WPF.MacroEditorV2.Models;

/// <summary>
/// A font weight without WPF types: the OpenType weight, 1 to 999 (400 normal, 700 bold); 0 when unset.
/// </summary>
public readonly record struct CommonFontWeight(int OpenTypeWeight);

/// <summary>
/// Writes a CommonFontWeight as its OpenType weight number and reads it back.
/// </summary>
public class CommonFontWeightJsonConverter : JsonConverter<CommonFontWeight>
{
    public override void WriteJson(JsonWriter writer, CommonFontWeight value, JsonSerializer serializer)
    {
        writer.WriteValue(value.OpenTypeWeight);
    }

    public override CommonFontWeight ReadJson(JsonReader reader, Type objectType, CommonFontWeight existingValue, bool hasExistingValue, JsonSerializer serializer)
    {
        return reader.Value == null ? default : new CommonFontWeight(Convert.ToInt32(reader.Value));
    }
}
