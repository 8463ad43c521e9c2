/*
 * View model that only reports itself as the activity information flyout type; it adds no state or
 * commands.
 */
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
  public class ActivityInformationFlyoutViewModel : ItemMenuFlyoutViewModel
  {
    // Public properties
    public override EditorItemFlyoutMenuType FlyoutMenuType => EditorItemFlyoutMenuType.ActivityInformation;

    // Constructor
    public ActivityInformationFlyoutViewModel()
    {
    }
  }
}
