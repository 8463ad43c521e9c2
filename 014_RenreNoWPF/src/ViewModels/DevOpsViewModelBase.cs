/*
 * Base view model that ties a messenger, an activity log and user-input dialogs together for its
 * subclasses. The constructor takes the messenger from the message service and builds a sorted
 * view over the activity list. It then registers three default message handlers and a subclass
 * hook; the Unregister methods remove the same set. Log changes run through DispatcherService, and
 * HasUnseenLoggingMessages is raised whenever the view reports a change while the log is hidden.
 * The dialog helpers reduce each three-way dialog result to a value, null or an empty list, and
 * show a toast when the user cancels.
 */
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages.Async;
using SiMon_Common.ReturnValues;
using SiMon_Common.ViewModels;
using PelroVan.WPF.Services;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using ClipboardExtensions = PelroVan.WPF.Extensions.ClipboardExtensions;
using Resources = SiMon_Languages.Resources;


namespace RenreNo.WPF.ViewModels;

public partial class DevOpsViewModelBase : BaseViewModel, ICanLogActivity
{
    protected readonly ILogger _Logger;
    protected readonly IMessageService _MessageService;
    protected readonly IMessenger _Messenger;
    /// <summary>
    /// Backing store for ActivityLog. A plain List raises no change events, so the view only sees
    /// additions or clears when UpdateActivityLogView calls Refresh.
    /// </summary>
    protected readonly List<clsDateString> _ActivityLogItems = new();

    /// <summary>
    /// Generated observable property. While it is true, view changes do not mark messages as
    /// unseen.
    /// </summary>
    [ObservableProperty]
    protected bool _IsActivityLogCurrentlyVisible;

    /// <summary>
    /// Set by ActivityLog_CollectionChanged and cleared only by ResetUnseenMessages.
    /// </summary>
    [ObservableProperty]
    protected bool _HasUnseenLoggingMessages = false;

    [ObservableProperty]
    protected ICollectionView _ActivityLog;

    /// <summary>
    /// Updated on every add, even when the view refresh is deferred. ClearActivityLog does not
    /// reset it.
    /// </summary>
    [ObservableProperty]
    protected clsDateString _LatestLogItem;

    /// <summary>
    /// Settable so the dispatcher can be swapped out. All activity-log changes and refreshes go
    /// through its Invoke.
    /// </summary>
    public IDispatcherService DispatcherService { get; set; }

    /// <summary>
    /// The activity log view is built before the handlers are registered, so a handler that logs
    /// finds ActivityLog already set.
    /// </summary>
    public DevOpsViewModelBase(IMessageService messageService, ILogger logger) : base(messageService.GetMessenger())
    {
        _MessageService = messageService;
        _Messenger      = messageService.GetMessenger();
        _Logger         = logger;
        DispatcherService = new WindowsDispatcherService();
        IsActive          = true;

        // GetDefaultView returns the view shared by every binding to this list. Sorting by the
        // Timestamp property shows entries in time order, not insertion order.
        ActivityLog = CollectionViewSource.GetDefaultView(_ActivityLogItems);
        ActivityLog.SortDescriptions.Add(new SortDescription("Timestamp", ListSortDirection.Ascending));
        ActivityLog.CollectionChanged += ActivityLog_CollectionChanged;

        // This runs inside the base constructor, so a subclass override of
        // RegisterCustomMessageHandler executes before the subclass constructor body and sees its
        // fields still unset.
        RegisterMessageHandler();
    }

    /// <summary>
    /// The toolkit messenger throws if the same recipient registers the same message type twice, so
    /// call UnregisterMessageHandler before registering again.
    /// </summary>
    protected void RegisterMessageHandler()
    {
        RegisterDefaultMessageHandler();
        RegisterCustomMessageHandler();
    }

    private void RegisterDefaultMessageHandler()
    {
        _Messenger.Register<ImportHasFinishedMessage>(this, HandleImportHasFinishedMessage);
        _Messenger.Register<PackageHasBeenInstalledMessage>(this, HandlePackageHasBeenInstalledMessage);
        _Messenger.Register<PackageHasBeenUninstalledMessage>(this, HandlePackageHasBeenUninstalledMessage);
    }

    /// <summary>
    /// Hook for subclasses to register extra message types. Pair it with
    /// UnregisterCustomMessageHandler.
    /// </summary>
    protected virtual void RegisterCustomMessageHandler()
    { }

    protected void UnregisterMessageHandler()
    {
        UnregisterDefaultMessageHandler();
        UnregisterCustomMessageHandler();
    }

    private void UnregisterDefaultMessageHandler()
    {
        _Messenger.Unregister<ImportHasFinishedMessage>(this);
        _Messenger.Unregister<PackageHasBeenInstalledMessage>(this);
        _Messenger.Unregister<PackageHasBeenUninstalledMessage>(this);
    }

    protected virtual void UnregisterCustomMessageHandler()
    { }

    /// <summary>
    /// Overridable no-op. The messenger calls it with this instance as recipient.
    /// </summary>
    protected virtual void HandleImportHasFinishedMessage(object recipient, ImportHasFinishedMessage message)
    { }

    protected virtual void HandlePackageHasBeenInstalledMessage(object recipient, PackageHasBeenInstalledMessage message)
    { }

    protected virtual void HandlePackageHasBeenUninstalledMessage(object recipient, PackageHasBeenUninstalledMessage message)
    { }

    /// <summary>
    /// Fires when the view refreshes, including after ClearActivityLog, so a clear while hidden
    /// also sets the unseen flag.
    /// </summary>
    private void ActivityLog_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
    {
        if (IsActivityLogCurrentlyVisible) return;
        HasUnseenLoggingMessages = true;
    }

    public IMessageService MessageService => _MessageService;

    /// <summary>
    /// Each of these expression-bodied properties builds a new command on every read, so a
    /// binding's command instance and any running state are not shared with later reads.
    /// </summary>
    public IAsyncRelayCommand DebugCommand => new AsyncRelayCommand(Debug, () => true);

    public IAsyncRelayCommand OpenPathInFileExplorerCommand => new AsyncRelayCommand<string>(OpenPathInFileExplorer, _ => true);

    public ICommand ClearActivityLogCommand => new RelayCommand(ClearActivityLog, () => true);

    private async Task Debug()
    {
        await Task.CompletedTask;
    }

    /// <summary>
    /// Returns the runtime type name, so subclasses report their own name. VMName is an alias.
    /// </summary>
    protected string ViewModelName() => GetType().Name;

    protected string VMName() => ViewModelName();

    /// <summary>
    /// Starts Explorer with the given path selected in its parent folder, for example C:\a\b.txt
    /// gives /e, /select, "C:\a\b.txt". Blank input does nothing.
    /// </summary>
    protected async Task OpenPathInFileExplorer(string input)
    {
        if (string.IsNullOrWhiteSpace(input)) return;
        try
        {
            // Quotes are removed from the input so the path cannot end the quoted argument early.
            string args = $"/e, /select, \"{input.Replace("\"", string.Empty)}\"";
            var info = new ProcessStartInfo();
            info.FileName = "explorer";
            info.Arguments = args;
            Process.Start(info);
        }
        catch (Exception)
        {
            // Any failure to start the process is turned into a toast rather than thrown.
            await ShowToast($"Could not open \"{input}\" in file explorer");
        }

        await Task.CompletedTask;
    }

    /// <summary>
    /// Public entry point that forwards to the overridable OnKeyPress.
    /// </summary>
    public async Task HandleKeyPress(KeyEventArgs e)
    {
        await OnKeyPress(e);
    }

    protected virtual async Task OnKeyPress(KeyEventArgs e)
    {
        await Task.CompletedTask;
    }

    /// <summary>
    /// Returns the entered text, or null if the dialog was cancelled (with a toast) or invalid
    /// (silently). Callers must treat null as no input.
    /// </summary>
    protected async Task<string> GetUserInput(string message, string title = "", string suggestion = "")
    {
        string identifier = null;
        bool operationCancelled = false;
        bool operationInvalid = false;

        // ConfigureAwait(true) keeps the continuation on the captured context, normally the UI
        // thread.
        InputDialogResult result = await _MessageService.SendUserInputRequest(message, title, suggestion).ConfigureAwait(true);
        // Switch runs exactly one of the three callbacks, which set the local flags checked below.
        result.Switch(input =>
        {
            identifier = input;
        }, _ =>
        {
            operationCancelled = true;
        }, _ =>
        {
            operationInvalid = true;
        });

        if (operationInvalid) return null;
        if (operationCancelled)
        {
            await _MessageService.SendToastMessage("Operation cancelled");
            return null;
        }
        return identifier;
    }

    /// <summary>
    /// Same three-way handling as GetUserInput, returning null on cancel or invalid.
    /// </summary>
    protected async Task<PasswordInput> GetUserPasswordInput(string message, string title = "Please enter password")
    {
        PasswordInput passwordInput = null;
        bool operationCancelled = false;
        bool operationInvalid = false;

        PasswordDialogResult result = await _MessageService.SendPasswordRequest(title, message).ConfigureAwait(true);
        result.Switch(input =>
        {
            passwordInput = input;
        }, _ =>
        {
            operationCancelled = true;
        }, _ =>
        {
            operationInvalid = true;
        });

        if (operationInvalid) return null;
        if (operationCancelled)
        {
            await _MessageService.SendToastMessage("Operation cancelled");
            return null;
        }
        return passwordInput;
    }

    /// <summary>
    /// The file dialog request is synchronous. This method never returns null: invalid, cancelled
    /// or null results all give an empty list.
    /// </summary>
    protected async Task<List<string>> GetFilePathInput(string fileExtensionFilter = "All files (*.*) | *.*", bool allowMultiSelection = false, string startupLocation = null)
    {
        List<string> fileInputs = null;
        bool operationCancelled = false;
        bool operationInvalid = false;

        MultipleInputDialogResult result = _MessageService.SendFilePathRequest(fileExtensionFilter, allowMultiSelection, startupLocation);
        result.Switch(input =>
        {
            fileInputs = input;
        }, _ =>
        {
            operationCancelled = true;
        }, _ =>
        {
            operationInvalid = true;
        });

        if (operationInvalid) return [];
        if (operationCancelled)
        {
            await _MessageService.SendToastMessage("Operation cancelled");
            return [];
        }
        return fileInputs ?? [];
    }

    /// <summary>
    /// Like GetFilePathInput but for folders, and also never returns null.
    /// </summary>
    protected async Task<List<string>> GetDirectoryPathInput(bool allowMultiSelection = false, string startupLocation = null)
    {
        List<string> directoryInputs = null;
        bool operationCancelled = false;
        bool operationInvalid = false;

        MultipleInputDialogResult result = _MessageService.SendDirectoryPathRequest(allowMultiSelection, startupLocation);
        result.Switch(input =>
        {
            directoryInputs = input;
        }, _ =>
        {
            operationCancelled = true;
        }, _ =>
        {
            operationInvalid = true;
        });

        if (operationInvalid) return [];
        if (operationCancelled)
        {
            await ShowToast("Operation cancelled");
            return [];
        }
        return directoryInputs ?? [];
    }

    protected async Task ShowToast(string message)
    {
        await _MessageService.SendToastMessage(message);
    }

    /// <summary>
    /// Because GetDefaultView is shared per source collection, the sort added here affects every
    /// binding to that collection's default view. Calling it twice with a property name adds a
    /// duplicate sort description.
    /// </summary>
    public ICollectionView CreateViewSource<TGen>(IEnumerable<TGen> itemCollection, string? orderPropertyName = null, ListSortDirection direction = ListSortDirection.Ascending)
    {
        ICollectionView ret = CollectionViewSource.GetDefaultView(itemCollection);
        if (!string.IsNullOrWhiteSpace(orderPropertyName))
        {
            ret.SortDescriptions.Add(new SortDescription(orderPropertyName, direction));
        }

        return ret;
    }

    /// <summary>
    /// Any exception thrown by Send is logged and swallowed, so the caller continues.
    /// </summary>
    protected void SendMessage_DontCareForNoRecipient<T>(T message) where T : class
    {
        try
        {
            _Messenger.Send(message);
        }
        catch (Exception e)
        {
            _Logger.LogError(e);
        }
    }

    public void AddToActivityLog(string activityMessage, MessagePriority priority = MessagePriority.Default, bool refreshView = true)
    {
        // Wraps the text in a clsDateString with a null second argument.
        AddToActivityLog(new clsDateString(activityMessage, null, priority), refreshView);
    }

    public void AddToActivityLog(clsDateString activityItem, bool refreshView = true)
    {
        // Marshals the add onto the dispatcher. Pass refreshView false to batch several adds, then
        // call UpdateActivityLogView once.
        DispatcherService.Invoke(() =>
        {
            _ActivityLogItems.Add(activityItem);
            LatestLogItem = activityItem;

            if (refreshView) UpdateActivityLogView();
        });
    }

    public void UpdateActivityLogView()
    {
        DispatcherService.Invoke(() =>
        {
            ActivityLog?.Refresh();
        });
    }

    public void ClearActivityLog()
    {
        DispatcherService.Invoke(() =>
        {
            _ActivityLogItems.Clear();
            UpdateActivityLogView();
        });
    }

    public void ResetUnseenMessages()
    {
        HasUnseenLoggingMessages = false;
    }

    public IProgress<clsDateString> GetActivityLogProgress()
    {
        // Progress<T> captures the synchronization context at creation, so reports are posted to
        // the thread that called this method.
        return new Progress<clsDateString>(x => AddToActivityLog(x));
    }
}
