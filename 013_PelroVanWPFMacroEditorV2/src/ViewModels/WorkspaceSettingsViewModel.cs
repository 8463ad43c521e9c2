/*
 * Holds the editable workspace settings for the settings pages and exchanges them with the rest of
 * the editor through the injected messenger. Two selectors are backed by static item lists, and
 * changing a selected helper pushes its enum value into DimensionMode or PathMode through the
 * generated change callbacks. SetInitSettings copies a WorkspaceSettings object into the
 * properties, SaveCurrentSettings packs them into a new one and sends it, and the remaining
 * commands only send request messages. Page navigation comes either from the command or from a
 * NavigateToSettingsPageMessage.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.Models;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows.Data;
using System.Windows.Input;
using PelroVan.WPF.MacroEditorV2.Pathfinding;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
  public partial class WorkspaceSettingsViewModel : ObservableRecipient, IRecipient<NavigateToSettingsPageMessage>
  {
    #region Fields

    [ObservableProperty]
    private ICollectionView? _AvailableDimensionModes;

    [ObservableProperty]
    private ICollectionView? _AvailablePathModes;

    [ObservableProperty]
    private WorkspaceDimensionSelectorHelper? _SelectedDimensionModeHelper;

    /// <summary>
    /// Keeps the enum default until the constructor's selection runs the change callback.
    /// </summary>
    [ObservableProperty]
    private WorkspaceDimensionMode _DimensionMode;

    [ObservableProperty]
    private EnumDisplayHelper<PathMode>? _SelectedPathModeHelper;

    /// <summary>
    /// Matches the first entry of the path mode list, which the constructor also selects.
    /// </summary>
    [ObservableProperty]
    private PathMode _PathMode = PathMode.StraightLines;

    [ObservableProperty]
    private WorkspaceSetting _CurrentSetting = WorkspaceSetting.Overview;

    [ObservableProperty]
    private double _EditorWidth;
    [ObservableProperty]
    private double _EditorHeight;
    [ObservableProperty]
    private bool _AlwaysDisplayToolTipForLongDataKonfigSNames;

    [ObservableProperty]
    private bool _EnableSnapping;

    [ObservableProperty]
    private bool _UseSmartLines;
    /// <summary>
    /// Built once per type and shared by every instance, so each instance's default view wraps the
    /// same list.
    /// </summary>
    private static readonly List<WorkspaceDimensionSelectorHelper> _AvailableDimensionModeItems = GetAvailableDimensionModes();
    private static readonly List<EnumDisplayHelper<PathMode>> _AvailablePathModeItems = GetAvailablePathModes();
    #endregion //Fields

    #region Constructors

    public WorkspaceSettingsViewModel(IMessenger messenger) : base(messenger)
    {
      AvailableDimensionModes = CollectionViewSource.GetDefaultView(_AvailableDimensionModeItems);
      // Selecting the first entry runs the change callback, so DimensionMode starts as
      // DynamicDinA4.
      SelectedDimensionModeHelper = _AvailableDimensionModeItems.FirstOrDefault();

      AvailablePathModes = CollectionViewSource.GetDefaultView(_AvailablePathModeItems);
      // Likewise sets PathMode to StraightLines through its callback.
      SelectedPathModeHelper = _AvailablePathModeItems.FirstOrDefault();
    }

    #endregion //Constructors

    #region Interface implementations

    /// <summary>
    /// ObservableRecipient registers this handler only while IsActive is true, so messages sent
    /// while inactive are not received.
    /// </summary>
    public void Receive(NavigateToSettingsPageMessage message)
    {
      NavigateToSettingPage(message.Setting);
    }

    #endregion //Interface implementations

    #region Commands
    public ICommand NavigateToSettingPageCommand
    {
      // Each read of a command property creates a new RelayCommand, and every can-execute
      // predicate here returns true.
      get { return new RelayCommand<WorkspaceSetting>(NavigateToSettingPage, _ => true); }
    }
    public ICommand SetDimensionModeCommand
    {
      get { return new RelayCommand<WorkspaceDimensionMode>(SetDimensionMode, _ => true); }
    }
    public ICommand SaveCurrentSettingsCommand
    {
      get { return new RelayCommand(SaveCurrentSettings, () => true); }
    }

    public ICommand OpenCacheAnalysisWindowCommand
    {
      get { return new RelayCommand(OpenCacheAnalysisWindow, () => true); }
    }
    public ICommand SetInitSettingsCommand
    {
      get { return new RelayCommand<WorkspaceSettings?>(SetInitSettings, _ => true); }
    }
    public ICommand SaveCurrentConfigurationCommand
    {
      get { return new RelayCommand(SaveCurrentConfiguration, () => true); }
    }
    #endregion //Commands

    #region Methods
    private void SetDimensionMode(WorkspaceDimensionMode mode)
    {
      // A mode absent from the list makes Find return null, and the callback then falls back to
      // DynamicDinA4.
      SelectedDimensionModeHelper = _AvailableDimensionModeItems.Find(x => x.Mode == mode);
    }
    private void NavigateToSettingPage(WorkspaceSetting item)
    {
      CurrentSetting = item;
    }
    private void SaveCurrentSettings()
    {
      // Snapshots the current property values into a fresh settings object for the message.
      WorkspaceSettings settings = new()
      {
        DimensionWidth = EditorWidth,
        DimensionHeight = EditorHeight,
        DimensionMode = DimensionMode,
        AlwaysDisplayToolTipForLongDataKonfigSNames = AlwaysDisplayToolTipForLongDataKonfigSNames,
        EnableSnapping = EnableSnapping,
        UseSmartLines = UseSmartLines,
        PathMode = PathMode
      };
      SaveCurrentSettingsMessage message = new(settings);
      Messenger.Send(message);
    }
    private void SaveCurrentConfiguration()
    {
      SaveCurrentConfigurationMessage message = new();
      Messenger.Send(message);
    }

    private void OpenCacheAnalysisWindow()
    {
      RequestToOpenCacheAnalysisWindowMessage message = new();
      Messenger.Send(message);
    }
    private void SetInitSettings(WorkspaceSettings? settings)
    {
      // Null input leaves every property unchanged.
      if (settings == null) return;
      EditorWidth = settings.DimensionWidth;
      EditorHeight = settings.DimensionHeight;
      // The selector follows the loaded mode, and DimensionMode then takes the loaded value.
      SelectedDimensionModeHelper = _AvailableDimensionModeItems.Find(x => x.Mode == settings.DimensionMode);
      // When no list item matches, the callback first sets DynamicDinA4 and this assignment then
      // replaces it with the loaded mode while the selector stays null.
      DimensionMode = settings.DimensionMode;
      AlwaysDisplayToolTipForLongDataKonfigSNames = settings.AlwaysDisplayToolTipForLongDataKonfigSNames;
      EnableSnapping = settings.EnableSnapping;
      UseSmartLines = settings.UseSmartLines;
      // PathMode is set only through the callback, so a loaded path mode missing from the list
      // becomes StraightLines.
      SelectedPathModeHelper = _AvailablePathModeItems.Find(x => x.Value == settings.PathMode);
    }

    /// <summary>
    /// The order matters because the constructor selects the first entry as the default.
    /// </summary>
    private static List<WorkspaceDimensionSelectorHelper> GetAvailableDimensionModes()
    {
      return
      [
        new WorkspaceDimensionSelectorHelper(WorkspaceDimensionMode.DynamicDinA4, "Dynamic resizing based on DinA4 format", "Tries to resize to workspace dynamically to use whole DinA4 pages"),
        new WorkspaceDimensionSelectorHelper(WorkspaceDimensionMode.Dynamic, "Dynamic resizing", "Tries to resize to workspace dynamically"),
        new WorkspaceDimensionSelectorHelper(WorkspaceDimensionMode.Fixed, "Fixed values", "Uses fixed size for workspace"),
      ];
    }

    private static List<EnumDisplayHelper<PathMode>> GetAvailablePathModes()
    {
      // Each brace pair calls an Add extension taking the enum value and its label, since List has
      // no two-argument Add.
      return new List<EnumDisplayHelper<PathMode>>
      {
        { PathMode.StraightLines, "Straight lines" },
        { PathMode.PathFinding_AStar8D, "Path finding (A*, 8 dimensions)" },
        { PathMode.PathFinding_AStar4D, "Path finding (A*, 4 dimensions)" },
      };
    }
    #endregion //Methods

    #region Callbacks of Observable Properties

    partial void OnSelectedDimensionModeHelperChanged(WorkspaceDimensionSelectorHelper? value)
    {
      // The generated setter calls this only when the value actually changes, and null maps to
      // DynamicDinA4.
      DimensionMode = value?.Mode ?? WorkspaceDimensionMode.DynamicDinA4;
    }
    partial void OnSelectedPathModeHelperChanged(EnumDisplayHelper<PathMode>? value)
    {
      // Null maps to StraightLines, the same value the field starts with.
      PathMode = value?.Value ?? PathMode.StraightLines;
    }

    #endregion //Callbacks of Observable Properties
  }
}
