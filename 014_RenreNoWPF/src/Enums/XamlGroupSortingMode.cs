namespace RenreNo.WPF.Enums;

/// <summary>
/// Where grouped schemas stand in the schema list.
/// </summary>
public enum XamlGroupSortingMode
{
    GroupsFirst,
    GroupsLast,
    AlphabeticalWithNonGroupItems,
}
