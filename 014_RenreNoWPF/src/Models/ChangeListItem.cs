/*
 * Describes one change-list row for an item that was added, removed or updated. Rows are built
 * only through the three static factories. Added and removed rows fill Item and IsIO, while
 * updated rows fill OldItem, UpdatedItem and UpdatedProperties instead. The readable properties
 * then pick a symbol and a type description according to ChangeType.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using SiMon_Classes;
using RenreNo.WPF.Business;

namespace RenreNo.WPF.Models;

public class ChangeListItem : ChangeListBase
{
    public override string DisplayName { get; }
    public ChangeType ChangeType { get; }

    public DevOpsSaveType SaveType { get; }

    /// <summary>
    /// Maps Added to "+", Removed to "-" and Updated to "M"; any other value gives an empty string.
    /// </summary>
    public string ReadableChangeType => ChangeType switch
    {
        ChangeType.Added => "+",
        ChangeType.Removed => "-",
        ChangeType.Updated => "M",
        _ => ""
    };

    /// <summary>
    /// Updated rows read UpdatedItem because Item is null for them.
    /// </summary>
    public string ReadableTypeDescription => ChangeType switch
    {
        ChangeType.Added => Item != null ? StringHelper.GetReadableType(Item) : "",
        ChangeType.Removed => Item != null ? StringHelper.GetReadableType(Item) : "",
        ChangeType.Updated => UpdatedItem != null ? StringHelper.GetReadableType(UpdatedItem) : "",
        _ => ""
    };

    public Type Type { get; }

    public IDevOpsChangeable Item { get; }

    /// <summary>
    /// Set only on Updated rows; null on added and removed rows.
    /// </summary>
    public IDevOpsChangeable OldItem { get; }

    public IDevOpsChangeable UpdatedItem { get; }

    /// <summary>
    /// Set only by the added/removed constructor, so it is always false on Updated rows.
    /// </summary>
    public bool IsIO { get; }

    public List<PropertyInfo> UpdatedProperties { get; } = new List<PropertyInfo>();

    private ChangeListItem(IDevOpsChangeable item, ChangeType changeType)
    {
        ChangeType = changeType;
        // Only the added/removed factories call this constructor; an Updated type is rejected
        // because that row also needs the old item and the property differences.
        if (changeType == ChangeType.Updated) throw new ArgumentException("Change type update requires a second item");

        // A null identifier becomes an empty display name.
        DisplayName = item.GetIdentifier() ?? "";
        Type = item.GetType();
        SaveType = item.GetDevOpsSaveType();
        Item = item;
        IsIO = item is IInputOutput;
    }

    private ChangeListItem(IDevOpsChangeable oldItem,
        IDevOpsChangeable updatedItem,
        UnequalPropertyValueInfo unequalProperties)
    {
        ChangeType = ChangeType.Updated;
        DisplayName = updatedItem.GetIdentifier() ?? "";
        Type = updatedItem.GetType();
        SaveType = updatedItem.GetDevOpsSaveType();
        OldItem = oldItem;
        UpdatedItem = updatedItem;
        // Replaces the default empty list with the list from the difference info.
        UpdatedProperties = unequalProperties.UnequalProperties;
    }

    public static ChangeListItem CreateAddedItem(IDevOpsChangeable item)
    {
        return new ChangeListItem(item, ChangeType.Added);
    }

    public static ChangeListItem CreateRemovedItem(IDevOpsChangeable item)
    {
        return new ChangeListItem(item, ChangeType.Removed);
    }

    public static ChangeListItem CreateUpdatedItem(IDevOpsChangeable oldItem,
        IDevOpsChangeable updatedItem,
        UnequalPropertyValueInfo unequalProperties)
    {
        return new ChangeListItem(oldItem, updatedItem, unequalProperties);
    }
}
