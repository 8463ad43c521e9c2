namespace RenreNo.WPF;

/// <summary>
/// Names of settings kept in the local storage; callers use nameof(member) as the key.
/// </summary>
internal static class SettingsBase
{
    internal const string XamlSchemasGroupSortingMode = nameof(XamlSchemasGroupSortingMode);
}
