namespace RenreNo.WPF.Enums;

/// <summary>
/// Kind of resource dictionary a duplicate key was found in.
/// </summary>
public enum ResourceType
{
    Xaml,
    Xamarin,
}
