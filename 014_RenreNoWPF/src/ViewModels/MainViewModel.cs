/*
 * Drives navigation for one host connection. The page list holds every registered view model type
 * deriving from DevOpsViewModelBase, sorted by name. SwitchTo resolves a target type to an
 * instance from the service provider, pushes the current view model onto a history stack and shows
 * the new one. Content-switch and reload requests are answered only when their identifier matches
 * this cache's identifier, while switch-back and macro-editor requests are always answered.
 * Selecting a page in the list feeds back into SwitchTo through the SelectedPage change handler.
 */
using Microsoft.Extensions.DependencyInjection;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Messages.Async;
using RenreNo.WPF.Models;
using RenreNo.WPF.Services;

namespace RenreNo.WPF.ViewModels;

/// <summary>
/// The main view of one host connection: the list of editors and the editor shown. It answers the
/// requests to switch content (by view model type, or by a view type named after its view model),
/// to switch back, to show the macro editor and to reload the host; hotkeys go to the hotkey service.
/// </summary>
public partial class MainViewModel : DevOpsViewModelCacheBase
{
    private readonly IServiceProvider _Provider;
    private readonly IViewModelService _ViewModelService;
    private readonly HotkeyService _HotkeyService;
    private readonly IDevOpsWebsocketSender _WebsocketSender;
    /// <summary>
    /// Holds previously shown view models with the most recent on top; SwitchBack pops from it, and
    /// nothing limits its size.
    /// </summary>
    private readonly Stack<DevOpsViewModelBase> _History = new();

    public MainViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger, IServiceProvider provider,
        IViewModelService viewModelService, HotkeyService hotkeyService, IDevOpsWebsocketSender websocketSender) : base(cache, messageService, logger)
    {
        _Provider = provider;
        _ViewModelService = viewModelService;
        _HotkeyService = hotkeyService;
        _WebsocketSender = websocketSender;
        Pages = viewModelService.ViewModelTypes.Where(x => typeof(DevOpsViewModelBase).IsAssignableFrom(x)).OrderBy(x => x.Name).ToList();

        // The identifier check keeps a request addressed to another cache's main view from being
        // answered here.
        _Messenger.Register<SwitchContentMessageAsync>(this, (_, m) => { if (m.InstanceIdentifier == Cache.Identifier) m.Reply(SwitchTo(m.TargetView, m.AdditionalParameter)); });
        _Messenger.Register<TrySwitchBackContentMessageAsync>(this, (_, m) => m.Reply(SwitchBack()));
        _Messenger.Register<NavigateToMacroEditorMessage>(this, (_, m) => m.Reply(SwitchTo(typeof(MacroEditorViewModel), null)));
        _Messenger.Register<ReloadHostMessageAsync>(this, (_, m) => { if (m.ControlIdentifier == Cache.Identifier) m.Reply(ReloadHost()); });
    }

    public List<Type> Pages { get; }

    [ObservableProperty]
    private Type? _SelectedPage;

    [ObservableProperty]
    private DevOpsViewModelBase? _CurrentViewModel;

    partial void OnSelectedPageChanged(Type? value)
    {
        // The type comparison breaks a loop: Show sets SelectedPage to the shown type, which calls
        // this handler again, and the equal types then skip the switch.
        if (value != null && value != CurrentViewModel?.GetType()) _ = SwitchTo(value, null);
    }

    public Task<bool> SwitchTo(Type target, object? parameter)
    {
        // A view type maps to its view model by appending "Model" to its name, so MainView becomes
        // MainViewModel, which is looked up among the registered view model types.
        var viewModelType = typeof(DevOpsViewModelBase).IsAssignableFrom(target) ? target
            : _ViewModelService.ViewModelTypes.FirstOrDefault(x => x.Name == target.Name + "Model");
        // On failure a warning is logged and false is returned, with the history left unchanged.
        if (viewModelType == null || _Provider.GetService(viewModelType) is not DevOpsViewModelBase viewModel)
        {
            AddToActivityLog($"No view model found for {target.Name}", MessagePriority.Warning);
            return Task.FromResult(false);
        }

        // On the first switch there is no current view model, so nothing is pushed.
        if (CurrentViewModel != null) _History.Push(CurrentViewModel);
        Show(viewModel, parameter);
        return Task.FromResult(true);
    }

    private Task<bool> SwitchBack()
    {
        // An empty history returns false and keeps the current view.
        if (!_History.TryPop(out var previous)) return Task.FromResult(false);
        // Calls Show directly, so going back pushes nothing onto the history.
        Show(previous, null);
        return Task.FromResult(true);
    }

    private void Show(DevOpsViewModelBase viewModel, object? parameter)
    {
        // CurrentViewModel is set before SelectedPage so that the selection handler sees matching
        // types and does not switch a second time.
        CurrentViewModel = viewModel;
        SelectedPage = viewModel.GetType();
        _ViewModelService.ActiveViewModel = viewModel;
        viewModel.OnNavigation(parameter);
    }

    private async Task<bool> ReloadHost()
    {
        // The progress reporter is obtained before the work moves to the thread pool; each string
        // the sender reports is wrapped in a clsDateString for the log.
        var progress = GetActivityLogProgress();
        // Uses no cancellation, so the wait is bounded only by
        // AppSettings.TimeoutWaitingForReload.
        return await Task.Run(() => _WebsocketSender.SendReloadHostRequestAndWaitUntilFinished(CancellationToken.None, AppSettings.TimeoutWaitingForReload,
            new Progress<string>(x => progress.Report(new clsDateString(x)))));
    }

    public Task<bool> HandleHotkey(System.Windows.Input.Key key, bool ctrlPressed, bool shiftPressed, bool altPressed)
        => _HotkeyService.HandleHotkey(key, ctrlPressed, shiftPressed, altPressed);
}
