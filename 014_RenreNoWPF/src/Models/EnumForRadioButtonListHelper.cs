/*
 * Pairs values with display text for binding in selection lists. ExportTypeHelperItem fixes its
 * type, title, description and hidden flag at construction; only IsSelected can change afterwards,
 * and it notifies the view through ObservableObject.
 */
using System;
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;

namespace RenreNo.WPF.Models;

public class EnumCollectionHelper<T> where T : Enum
{
    public T EnumValue { get; set; }
    public string Description { get; set; }

    public EnumCollectionHelper(T enumValue, string description)
    {
        EnumValue = enumValue;
        Description = description;
    }
}

public class ExportTypeHelperItem : ObservableObject
{
    private bool _IsSelected;
    public string Title { get; }

    public string Description { get; }

    public DevOpsExportType ItemType { get; }

    public bool IsHidden { get; }
    public bool IsSelected
    {
        get => _IsSelected;
        // SetProperty raises PropertyChanged only when the new value differs from the stored one.
        set => SetProperty(ref _IsSelected, value);
    }

    public ExportTypeHelperItem(DevOpsExportType itemType, string title, string description, bool isHidden = false)
    {
        ItemType = itemType;
        Title = title;
        Description = description;
        IsHidden = isHidden;
    }
}
