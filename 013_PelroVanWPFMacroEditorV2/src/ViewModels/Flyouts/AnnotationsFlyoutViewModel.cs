/*
 * Presents the annotation menu as a collection view built once at construction, and handles a
 * choice through the ExecuteMenuOption relay command. The command logs the selected action and,
 * for SimpleText alone, sends a TextAnnotationPreviewItemSelectedMessage through Messenger. Any
 * other action is only traced.
 */
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models.Flyouts;
using PelroVan.WPF.MacroEditorV2.Utility;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Data;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
  public partial class AnnotationsFlyoutViewModel : ItemMenuFlyoutViewModel
  {
    #region Fields
    [ObservableProperty]
    private ICollectionView? _FlyoutOptions;
    #endregion //Fields
    #region Constructors

    public AnnotationsFlyoutViewModel()
    {
      // Wraps the annotation actions in their default collection view so bound list controls can
      // track the current item.
      FlyoutOptions = CollectionViewSource.GetDefaultView(FlyoutMenuItems.GetAnnotationMenuActions());
    }

    #endregion //Constructors

    #region Properties
    
    public override EditorItemFlyoutMenuType FlyoutMenuType => EditorItemFlyoutMenuType.Annotations;
    
    #endregion //Properties

    #region Commands

    /// <summary>
    /// Executes item menu command
    /// </summary>
    /// <param name="option"></param>
    [RelayCommand]
    private void ExecuteMenuOption(AnnotationFlyoutMenuOption? option)
    {
      // A null option, such as a command parameter with no bound item, returns before tracing or
      // sending anything.
      if (option == null) return;
      AnnotationFlyoutAction action = option.FlyoutAction;
      
      Trace.TraceInformation($"Menu option {action} has been selected");
      // Actions without a case here fall through silently after the trace entry.
      switch(action)
      {
        case AnnotationFlyoutAction.SimpleText:
        {
           Messenger.Send(new TextAnnotationPreviewItemSelectedMessage());
           break;
        }
      }
    }

    #endregion //Commands

  }
}
