namespace RenreNo.WPF;

/// <summary>
/// Toast texts after saving items of one kind (the kind as the view model describes it).
/// </summary>
internal static class OutputStringHelper
{
    internal static string SingleItemSavedMessage(string typeDescription) => $"The {typeDescription} has been saved";

    internal static string AllItemsSavedMessage(string typeDescription) => $"All items of type {typeDescription} have been saved";
}
