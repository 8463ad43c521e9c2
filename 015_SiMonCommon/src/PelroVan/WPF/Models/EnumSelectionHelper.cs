/*
 * Pairs an enum value with display text as observable properties that the toolkit generates from
 * the fields. An extension Add lets a list of these pairs be filled with value-and-text pairs.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace PelroVan.WPF.Models;

public partial class EnumDisplayHelper<TEnum> : ObservableObject where TEnum : Enum
{
    #region fields

    [ObservableProperty]
    private TEnum _Value;

    [ObservableProperty]
    private string _DisplayText = string.Empty;

    #endregion


    #region constructors

    public EnumDisplayHelper(TEnum value, string displayText)
    {
        Value = value;
        DisplayText = displayText;
    }

    #endregion
}

public static class EnumDisplayHelperExtensions
{
    /// <summary>
    /// Because it is named Add, collection initializers such as { { value, "text" } } can use it on
    /// these lists.
    /// </summary>
    public static void Add<TEnum>(this List<EnumDisplayHelper<TEnum>> items, TEnum value, string displayText)
        where TEnum : Enum
    {
        items.Add(new EnumDisplayHelper<TEnum>(value, displayText));
    }
}
