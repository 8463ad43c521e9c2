using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Services;
using SiMon_Classes;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Data;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
  /// <summary>
  /// Viewmodel class for the functions-flyoutmenu
  /// containing the main functional functions for the user to interact with.
  /// </summary>
  public partial class FunctionsFlyoutViewModel : ItemMenuFlyoutViewModel,
    IRecipient<AvailableMacroTemplatesUpdatedMessage>
  {
    #region Private Fields

    // Service for cacheing macro-templates for menu-listing and caching.
    private readonly IMacroEditorCacheService _MacroEditorCacheService;

    // Collectionview of the available macro-templates for the menu-listing.
    [ObservableProperty]
    private ICollectionView _AvailableMacroTemplatesView;

    // Currently selected macro-template.
    [ObservableProperty]
    private clsMacroVorlage _SelectedMacroTemplate;

    #endregion Private Fields

    #region Constructor

    /// <summary>
    /// Constructor.
    /// </summary>
    /// <param name="macroEditorCacheService">Service for cacheing macro-templates.</param>
    /// <param name="messenger">Messenger for sending and receiving messages.</param>
    public FunctionsFlyoutViewModel(
    IMacroEditorCacheService macroEditorCacheService,
    IMessenger messenger) : base(messenger)
    {
      _MacroEditorCacheService = macroEditorCacheService;
      // The view has to exist before any message arrives; Receive and the filter-change handler
      // only refresh a view that is already set.
      UpdateCollection();
    } //Constructor

    /// <summary>
    /// Method to update the collection of macro-templates.
    /// </summary>
    private void UpdateCollection()
    {
      var collection = _MacroEditorCacheService.AvailableMacroTemplates;

      // GetDefaultView returns the shared view for this collection instance, so the sort and
      // filter set here apply to every binding to the same collection.
      AvailableMacroTemplatesView = CollectionViewSource.GetDefaultView(
        collection);

      // A sort description is added on each call; if the cache hands back the same collection, the
      // view builds up duplicate name sorts.
      AvailableMacroTemplatesView.SortDescriptions.Add(new SortDescription(
        nameof(clsMacroVorlage.sName),
        ListSortDirection.Ascending));

      // The filter reads MacroTemplateFilterString each time it runs, so a changed string only
      // takes effect after Refresh.
      AvailableMacroTemplatesView.Filter = MacroTemplateFilter;
    } //UpdateCollection

    #endregion Constructor

    #region Properties

    /// <summary>
    /// Property for the current flyout-menu type.
    /// </summary>
    public override EditorItemFlyoutMenuType FlyoutMenuType =>
      EditorItemFlyoutMenuType.Functions;

    /// <summary>
    /// Command to handle template-actions (preview or download).
    /// </summary>
    [RelayCommand]
    private void ExecuteTemplateAction(EditorFunctionAction action)
    {
      var template = SelectedMacroTemplate;
      // Without a selection no action runs and nothing is traced.
      if (template == null) return;

      Trace.TraceInformation($"Executing action {action} for template {template.sName}");

      switch (action)
      {
        // Download has no action here; only preview sends a message.
        case EditorFunctionAction.Undefined:
          break;
        case EditorFunctionAction.AddPreview:
          Messenger.Send(
            new MacroTemplatePreviewItemSelectedMessage(template));
          break;
      }
    } //ExecuteTemplateAction

    /// <summary>
    /// Command to enable the display of macro-descriptions
    /// </summary>
    [RelayCommand]
    private void EnableMacroDescription()
    {
      ShowMacroDescription = true;
    } //EnableMacroDescription

    /// <summary>
    /// Command to disable the display of macro-descriptions
    /// </summary>
    [RelayCommand]
    private void DisableMacroDescription()
    {
      ShowMacroDescription = false;
    } //DisableMacroDescription

    private bool MacroTemplateFilter(object item)
    {
      var template = item as clsMacroVorlage;
      // Anything that is not a template is hidden from the list.
      if (template == null) return false;

      var filter = MacroTemplateFilterString;
      // An empty or whitespace filter shows every template.
      if (string.IsNullOrWhiteSpace(filter)) return true;

      // Matching is a case-insensitive substring test, checked against name, then header, then
      // description; for example "mail" matches the name "SendMail".
      if (template.sName.Contains(filter, StringComparison.OrdinalIgnoreCase))
      {
        return true;
      }

      var metaData = template.MetaData;
      if (metaData != null)
      {
        var header = metaData.Header;
        var description = metaData.Description;

        if (!string.IsNullOrWhiteSpace(header)
            && header.Contains(filter, StringComparison.OrdinalIgnoreCase))
        {
          return true;
        }

        if (!string.IsNullOrWhiteSpace(description)
            && description.Contains(filter, StringComparison.OrdinalIgnoreCase))
        {
          return true;
        }
      }

      return false;
    } //MacroTemplateFilter

    public void Receive(
      AvailableMacroTemplatesUpdatedMessage message)
    {
      // A new view is built only when the collection itself was replaced; otherwise refreshing
      // re-runs the sort and filter on the items already there.
      if (message.CollectionWasUpdated ==  true)
      {
        UpdateCollection();
      }
      AvailableMacroTemplatesView?.Refresh();
    }

    private void UpdateMacroTemplateDescription(
      clsMacroVorlage template)
    {
      // Clearing the selection leaves the last name and description on show.
      if(template == null) return;
      SelectedMacroTemplateSName = template.sName;

      var metaData = template.MetaData;
      var header = metaData?.Header;
      var description = metaData?.Description;

      // A non-blank header takes the place of the template name in the displayed title.
      if (!string.IsNullOrWhiteSpace(header ))
      {
        SelectedMacroTemplateSName = header;
      }

      // Blank or missing descriptions show a fixed placeholder rather than an empty text.
      if(string.IsNullOrWhiteSpace(description))
      {
        SelectedMacroTemplateDescription = "No description";
      }
      else
        SelectedMacroTemplateDescription = description;
    } //UpdateMacroTemplateDescription

    #endregion Properties

    #region Observable Properties

    /// <summary>
    /// Observable property for the selected template name.
    /// </summary>
    [ObservableProperty]
    private string _SelectedMacroTemplateSName = "";

    /// <summary>
    /// Observable property for the selected template description.
    /// </summary>
    [ObservableProperty]
    private string _SelectedMacroTemplateDescription = "";

    /// <summary>
    /// Observable property for the filter-string of the macro templates.
    /// </summary>
    [ObservableProperty]
    private string _MacroTemplateFilterString = "";

    /// <summary>
    /// Observable property for the macro-template string-filter.
    /// </summary>
    [ObservableProperty]
    private bool _IsMacroTemplateStringFilterActive = false;

    /// <summary>
    /// Observable property whehter to show the macro-description or not.
    /// </summary>
    [ObservableProperty]
    private bool _ShowMacroDescription = false;

    #endregion Observable Properties

    #region Partial Methods

    partial void OnSelectedMacroTemplateChanged(clsMacroVorlage value)
    {
      UpdateMacroTemplateDescription(value);
    }

    partial void OnMacroTemplateFilterStringChanged(string value)
    {
      AvailableMacroTemplatesView?.Refresh();
    }

    #endregion Partial Methods
  } //FunctionsFlyoutViewModel
} //Namespace
