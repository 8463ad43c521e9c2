using System.Globalization;
using Newtonsoft.Json;
using SiMon_Classes;
using SiMon_ValueViewer.Library.Models;

namespace SiMon_ValueViewer.Library.Services;

/// <summary>Colour conversions between System.Drawing and ScottPlot.</summary>
public static class ColorProvider
{
    public static ScottPlot.Color ConvertDrawingToScottPlot(System.Drawing.Color color) => new(color.R, color.G, color.B, color.A);
}

/// <summary>Texts of the value viewer in the current UI culture (SiMon_Languages); the key itself when a text is missing.</summary>
public class LanguageProvider
{
    public CultureInfo Culture { get; set; } = CultureInfo.CurrentUICulture;

    public string GetText(string key) => SiMon_Languages.Resources.ResourceManager.GetString(key, Culture) ?? key;
}

/// <summary>Reads saved value-viewer descriptions.</summary>
public static class FileHandler
{
    /// <summary>Nothing for empty text; throws on text that is not a DiagramData JSON.</summary>
    public static DiagramData GetDiagramDataFromJson(string json)
    {
        if (string.IsNullOrWhiteSpace(json)) return null;
        return JsonConvert.DeserializeObject<DiagramData>(json);
    }
}

/// <summary>Finds value-viewer data in the cache.</summary>
public static class DataHandler
{
    /// <summary>The data point named prefix + identifier (e.g. "xVV_" + dashboard name) holding a dashboard's saved description, or Nothing.</summary>
    public static clsDataKonfig GetDashboardConfigDKFromCache(clsCacheBase cache, string identifier, string prefix)
    {
        if (cache == null || string.IsNullOrEmpty(identifier)) return null;
        return cache.NewDKCacheDictionary.TryGetValue(prefix + identifier, out var dk) ? dk : null;
    }
}
