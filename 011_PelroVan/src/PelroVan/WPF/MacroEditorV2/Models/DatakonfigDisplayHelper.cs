/*
 * Adds observable SName, DataType and Exists values to ItemDisplayHelper.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace PelroVan.WPF.MacroEditorV2.Models;

public partial class DatakonfigDisplayHelper : ItemDisplayHelper
{
    [ObservableProperty] private string _SName = "";

    [ObservableProperty] private string _DataType = "";

    [ObservableProperty] private bool _Exists = false;
}
