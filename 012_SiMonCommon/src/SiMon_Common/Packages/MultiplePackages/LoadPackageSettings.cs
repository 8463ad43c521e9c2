/*
 * Describes how to pick one package version. Unset versions hold a shared 0.0 sentinel, and the
 * Has* flags compare against it by value. An explicitly set 0.0 therefore also counts as unset.
 */
using System.Text.Json.Serialization;

namespace SiMon_Common.Packages.MultiplePackages;
public class LoadPackageSettings
{
    [JsonIgnore]
    public bool HasMinimumVersion => MinimumVersion != _UnsetVersion;

    [JsonIgnore]
    public bool HasPreferredVersion => PreferredVersion != _UnsetVersion;

    [JsonIgnore]
    public bool HasFixVersion => FixVersion != _UnsetVersion;

    /// <summary>
    /// A JSON document without PackageName fails to deserialize, which TryLoad reports as false.
    /// </summary>
    [JsonRequired]
    public string PackageName { get; set; } = String.Empty;

    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingDefault)]
    public Version MinimumVersion { get; set; } = _UnsetVersion;

    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingDefault)]
    public Version PreferredVersion { get; set; } = _UnsetVersion;

    [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingDefault)]
    public Version FixVersion { get; set; } = _UnsetVersion;

    /// <summary>
    /// When true, the resolver ignores PreferredVersion and only FixVersion takes precedence.
    /// </summary>
    public bool UseLatestVersion { get; set; } = true;

    private static readonly Version _UnsetVersion = new Version();
}
