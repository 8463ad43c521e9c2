namespace RenreNo.WPF;

/// <summary>
/// What is done with a data point from the list.
/// </summary>
public enum DataKonfigActionType
{
    Unknown,
    Edit,
    EditPdk,
    RequestValues,
}
