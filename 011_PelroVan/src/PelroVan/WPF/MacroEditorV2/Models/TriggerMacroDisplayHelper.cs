/*
 * Observable display state for one trigger macro: its name, code and explanation, whether the
 * macro exists and whether it is active. Each setter raises change notifications.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Models;

public partial class TriggerMacroDisplayHelper : ItemDisplayHelper
{
  [ObservableProperty]
  public partial string SName { get; set; } = string.Empty;
  [ObservableProperty]
  public partial string Code { get; set; } = string.Empty;
  [ObservableProperty]
  public partial string Explanation { get; set; } = string.Empty;

  [ObservableProperty]
  public partial bool MacroExists { get; set; }

  [ObservableProperty]
  public partial bool IsActive { get; set; }
}
