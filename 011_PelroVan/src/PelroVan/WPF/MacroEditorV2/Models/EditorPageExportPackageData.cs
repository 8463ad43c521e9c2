/*
 * Observable name and version pair for one package listed under an exported macro template.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace PelroVan.WPF.MacroEditorV2.Models;

public partial class EditorPageExportPackageData : ObservableObject
{
    [ObservableProperty]
    private string _Name = "";

    [ObservableProperty]
    private string _Version = "";
}
