namespace RenreNo.WPF;

/// <summary>
/// How an item differs from the host's configuration.
/// </summary>
public enum ChangeType
{
    Added,
    Removed,
    Updated,
}
