using PelroVan.WPF.MacroEditorV2.Enums.Flyout;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
  /// <summary>
  /// Viewmodel for the empty-flyoutmenu, which is basically empty.
  /// </summary>
  public class EmptyFlyoutViewModel : ItemMenuFlyoutViewModel
  {
    /// <summary>
    /// Type that stands for the empty panel used before any real panel has been chosen.
    /// </summary>
    public override EditorItemFlyoutMenuType FlyoutMenuType => EditorItemFlyoutMenuType.Empty;

    public EmptyFlyoutViewModel()
    {

    } //Constructor
  } //EmptyFlyoutViewModel
} //Namespace
