/*
 * Describes one macro editor page whose content is stored as JSON in the data konfig named by
 * ConfigDatakonfigSName. Create gives a new page a unique name built from a GUID.
 * TryLoadingEditorItemCache parses the attached ConfigDK's LastValue into an EditorItemCache.
 * Header and description changes raise notifications through ObservableObject. Equality and
 * hashing use only the config name and the header.
 */
using System.Diagnostics;
using CommunityToolkit.Mvvm.ComponentModel;
using Newtonsoft.Json;
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Models;

[DebuggerDisplay("{PageHeader}, {ConfigDatakonfigSName}")]
[JsonObject]
public sealed class EditorPage : ObservableObject, ISavable, IEquatable<EditorPage>
{
    const string _PageDKsNameFormat = "xNetMacroEditorConfig_Page_{0}";

    /// <summary>
    /// A new GUID yields "xNetMacroEditorConfig_Page_" followed by the GUID's 36-character
    /// hyphenated text. Two created pages therefore practically never share a config name.
    /// </summary>
    static string GenerateNewPageDKName()
    {
        var guid = Guid.NewGuid();
        return string.Format(_PageDKsNameFormat, guid);
    }

    string _PageHeader = "Page";
    string _PageDescription = "Description";
    bool _HasIssues;

    [JsonProperty(PropertyName = "ConfigDK")]
    public string ConfigDatakonfigSName { get; set; } = "";

    [JsonProperty(PropertyName = "PageHeader")]
    public string PageHeader
    {
        get => _PageHeader;
        set => SetProperty(ref _PageHeader, value);
    }

    [JsonProperty(PropertyName = "PageDescription")]
    public string PageDescription
    {
        get => _PageDescription;
        // UIPageDescription is computed from PageDescription, so its change must be raised here;
        // SetProperty alone would notify only PageDescription. It is raised even when the value
        // did not change.
        set
        {
            SetProperty(ref _PageDescription, value);
            OnPropertyChanged(nameof(UIPageDescription));
        }
    }

    [JsonProperty(PropertyName = "NeedsHighPrivileges")]
    public bool NeedsHighPrivileges { get; set; }

    /// <summary>
    /// An empty or whitespace-only description shows as "No description".
    /// </summary>
    [JsonIgnore]
    public string UIPageDescription => string.IsNullOrWhiteSpace(PageDescription) ? "No description" : PageDescription;

    [JsonIgnore]
    public EditorItemCache? LoadedCache { get; set; }

    [JsonIgnore]
    public clsDataKonfig? ConfigDK { get; set; }

    [JsonIgnore]
    public bool HasUnsavedChanges { get; set; }

    [JsonIgnore]
    public bool HasIssues
    {
        get => _HasIssues;
        set => SetProperty(ref _HasIssues, value);
    }

    [JsonIgnore]
    public EditorWorkspacePosition? LastPosition { get; set; }

    public static EditorPage Create(string header, string description = "")
    {
        var dkName = GenerateNewPageDKName();
        return new()
        {
            ConfigDatakonfigSName = dkName,
            PageHeader = header,
            PageDescription = description,
        };
    }

    /// <summary>
    /// Returns null when ConfigDK is unset, when its LastValue is null or blank, or when
    /// deserialization throws. Every exception is swallowed, so callers cannot tell these cases
    /// apart. ConfigDK must be assigned first, or the result is always null.
    /// </summary>
    public EditorItemCache? TryLoadingEditorItemCache()
    {
        var dk = ConfigDK;
        var jsonString = dk?.LastValue;

        if (string.IsNullOrWhiteSpace(jsonString))
            return null;

        try
        {
            return JsonConvert.DeserializeObject<EditorItemCache>(jsonString);
        }
        catch (Exception)
        {
            return null;
        }
    }

    public override string ToString()
    {
        return $"Page: {PageHeader}, DK: {ConfigDatakonfigSName}";
    }

    public static bool operator ==(EditorPage? p1, EditorPage? p2)
    {
        return AreEqual(p1, p2);
    }

    public static bool operator !=(EditorPage? p1, EditorPage? p2)
    {
        return !AreEqual(p1, p2);
    }

    /// <summary>
    /// Two nulls are equal, and a null never equals a page. Otherwise both ConfigDatakonfigSName
    /// and PageHeader must match by ordinal comparison. The description and all other members are
    /// ignored.
    /// </summary>
    public static bool AreEqual(EditorPage? p1, EditorPage? p2)
    {
        if (p1 is null && p2 is null)
            return true;
        else if (p1 is null || p2 is null)
            return false;
        else
            return string.Equals(p1.ConfigDatakonfigSName, p2.ConfigDatakonfigSName)
                && string.Equals(p1.PageHeader, p2.PageHeader);
    }

    public bool Equals(EditorPage? other) => AreEqual(this, other);

    public override bool Equals(object? obj) => Equals(obj as EditorPage);

    /// <summary>
    /// This uses the same two members as AreEqual, so equal pages hash alike. Changing PageHeader
    /// changes the hash, so a page should not be renamed while it is a key in a hash set or
    /// dictionary.
    /// </summary>
    public override int GetHashCode() => HashCode.Combine(PageHeader.GetHashCode(), ConfigDatakonfigSName.GetHashCode());
}
