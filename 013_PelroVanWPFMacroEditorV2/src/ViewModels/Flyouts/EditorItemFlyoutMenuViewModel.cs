using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
  public partial class EditorItemFlyoutMenuViewModel : FlyoutMenuViewModel,
    IEditorItemFlyoutMenuViewModel,
    IRecipient<ChangeFlyoutMarginMessage>,
    IRecipient<OpenEditorItemFlyoutMessage>,
    IRecipient<SetWorkspaceManagerMessage>
  {
    private readonly IEditorItemFlyoutViewModelManagerService _FlyoutViewModelManagerService;
    private readonly IEditorWindowHostService _WindowHostService;

    /// <summary>
    /// Currently active/opened flyout-callable viewmodel.
    /// </summary>
    [ObservableProperty]
    private EditorItemFlyoutMenuType _CurrentFlyoutType;

    /// <summary>
    /// The current/active WorspaceManager.
    /// </summary>
    [ObservableProperty]
    private IEditorWorkspaceManager _WorkspaceManager;

    /// <summary>
    /// Constructor
    /// </summary>
    /// <param name="flyoutViewModelManagerService">Service for handling the individual flyout-viewmodels.</param>
    /// <param name="windowHostService">Service for handling window-functions (specifically for the activitylog).</param>
    public EditorItemFlyoutMenuViewModel(
        IEditorItemFlyoutViewModelManagerService flyoutViewModelManagerService,
        IEditorWindowHostService windowHostService,
        IMessenger messenger) : base(messenger)
    {
      _FlyoutViewModelManagerService = flyoutViewModelManagerService;
      _WindowHostService = windowHostService;
      
      // Activating registers the IRecipient handlers with the messenger; without it no open or
      // workspace messages arrive.
      IsActive = true;
      // Starts on the empty panel while CurrentFlyoutType keeps its default value, so the first
      // switch always replaces the panel.
      CurrentFlyout = _FlyoutViewModelManagerService.EmptyViewModel;
    }

    /// <summary>
    /// Method to receive/handle messages to open a specific flyout menu.
    /// </summary>
    /// <param name="message">The message to handle.</param>
    public void Receive(OpenEditorItemFlyoutMessage message)
    {
      IsFlyoutOpen = HandleFlyoutSwitching(message.MenuType, message.OpenIfClosed);
    } //Receive

    /// <summary>
    /// Method to receive/handle messages to open a the activity flyout menu.
    /// </summary>
    /// <param name="message">The message to handle.</param>
    public void Receive(OpenActivityLogMessage message)
    {
      // The switch result is discarded because the activity-log branch always returns false; the
      // open state here comes only from CloseAllFlyouts.
      HandleFlyoutSwitching(EditorItemFlyoutMenuType.ActivityInformation, true);
      IsFlyoutOpen = !message.CloseAllFlyouts;
    } //Receive

    /// <summary>
    /// Method to receive/handle messages to set the workspace manager.
    /// </summary>
    /// <param name="message">The message to handle.</param>
    public void Receive(SetWorkspaceManagerMessage message)
    {
      RegisterWorkspaceManager(message.Manager);
    } //Receive

    /// <summary>
    /// Method to register the workspace manager and set up the message-syncing
    /// between manager and the flyout-viewmodels.
    /// </summary>
    /// <param name="manager">The workspace manager to register.</param>
    public void RegisterWorkspaceManager(IEditorWorkspaceManager manager)
    {
      WorkspaceManager = manager;
      // Every flyout viewmodel gets the same manager, so all of them follow one active workspace.
      foreach (IFlyoutViewModel flyoutViewModel in _FlyoutViewModelManagerService.GetAll())
      {
        flyoutViewModel.RegisterWorkspaceManager(manager);
      }
    } //RegisterWorkspaceManager

    /// <summary>
    /// Command to handle flyout-switching based on the menutype given
    /// as command-parameter.
    /// </summary>
    /// <param name="type">Type of the flyout menu to activate.</param>
    [RelayCommand]
    private void SwitchFlyout(EditorItemFlyoutMenuType type)
    {
      IsFlyoutOpen = HandleFlyoutSwitching(type);
    } //SwitchFlyout

    private bool HandleFlyoutSwitching(
      EditorItemFlyoutMenuType type,
      bool openIfClosed = true)
    {
      // The activity log opens in its own window, not as a panel, so this always reports the
      // flyout as closed and leaves CurrentFlyout unchanged.
      if (type == EditorItemFlyoutMenuType.ActivityInformation)
      {
        _WindowHostService.OpenEditorActivityLog();
        return false;
      }

      var flyoutOriginalState = IsFlyoutOpen;

      // Picking the already-current type toggles the flyout: an open one closes and a closed one
      // opens, whatever openIfClosed says.
      if (CurrentFlyoutType == type) return !flyoutOriginalState;

      var flyoutViewModel = _FlyoutViewModelManagerService.GetFlyoutByType(type);
      // An unknown type leaves the current panel in place but reports closed, so callers that
      // assign the result close the flyout.
      if (flyoutViewModel == null) return false;

      CurrentFlyout = flyoutViewModel;
      CurrentFlyoutHeader = flyoutViewModel.FlyoutHeader;
      CurrentFlyoutHeaderIcon = flyoutViewModel.FlyoutHeaderIcon;
      // The type is set last, after the panel, header and icon, so the toggle check above only
      // matches a type whose panel was actually shown.
      CurrentFlyoutType = type;

      // Switching to another panel keeps the open state unless the flyout was closed and
      // openIfClosed asks to open it; a switch sent with openIfClosed false stays closed.
      if (flyoutOriginalState == false && openIfClosed == true) return true;
      return flyoutOriginalState;
    } //HandleFlyoutSwitching

    /// <summary>
    /// Method to attempt to close flyouts and
    /// prompting the user if necessary.
    /// </summary>
    /// <returns>True for flyout is allowed to close, otherwise false.</returns>
    protected async override Task<bool> AttemptToCloseFlyout()
    {
      // Closing is never refused here; the method always reports true.
      IsFlyoutOpen = false;
      await Task.CompletedTask;
      return true;
    } //AttemptToCloseFlyout

    /// <summary>
    /// Method to determine if the workspacemanager is passed.
    /// </summary>
    protected override bool HasWorkspaceManager()
    {
      return WorkspaceManager != null;
    } //HasWorkspaceManager

    /// <summary>
    /// Method to determine if the given workspace is the active one.
    /// </summary>
    /// <param name="workspace">The workspace to evaluate.</param>
    protected override bool CurrentWorkspaceIsActive(
      IEditorWorkspace workspace)
    {
      var current = WorkspaceManager?.CurrentWorkspace;
      // Without a manager or an active workspace, no workspace counts as active, even when the
      // argument is null too.
      if(current == null) return false;
      return current == workspace;
    } //CurrentWorkspaceIsActive
  } //EditorItemFlyoutMenuViewModel
} //Namespace
