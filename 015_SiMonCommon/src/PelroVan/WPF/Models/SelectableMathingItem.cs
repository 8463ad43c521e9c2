/*
 * Wraps an item with an observable selection flag, display identifier and order number for
 * binding. SelectableStringItem fixes the item type to string and forwards every constructor
 * argument unchanged.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace PelroVan.WPF.Models;

public partial class SelectableItem<T> : ObservableObject
{
    public SelectableItem(T item, string identifier, bool isSelected = false, int orderID = 0)
    {
        Item = item;
        IsSelected = isSelected;
        DisplayIdentifier = identifier;
        OrderID = orderID;
    }

    /// <summary>
    /// Set only in the constructor and raises no change notification, unlike the generated
    /// properties below.
    /// </summary>
    public T Item { get; }


    #region Properties

    [ObservableProperty]
    private bool _IsSelected = false;

    [ObservableProperty]
    private string _DisplayIdentifier = "";

    /// <summary>
    /// Defaults to 0 when the constructor is given no order number.
    /// </summary>
    [ObservableProperty]
    private int     _OrderID = 0;

    #endregion
}

public class SelectableStringItem(string item, string identifier, bool isSelected = false, int orderID = 0) : SelectableItem<string>(item, identifier, isSelected, orderID)
{
}
