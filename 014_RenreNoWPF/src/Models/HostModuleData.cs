using System.Collections.ObjectModel;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Common.Models;

namespace RenreNo.WPF.Models;

/// <summary>
/// One module of the host with its commands and requests; executing one raises the matching event,
/// which the host module manager turns into a websocket request.
/// </summary>
public partial class HostModuleData : ObservableObject
{
    public Guid ModuleGuid { get; set; }
    public string ModuleName { get; set; } = string.Empty;
    public DateTime TimestampAdded { get; set; }
    public DateTime TimestampRunning { get; set; }
    public DateTime TimestampLastSignal { get; set; }
    public DateTime TimestampUpdate { get; set; }

    // How long ago, refreshed by the host module manager's timer
    [ObservableProperty] private TimeSpan _TimespanAdded;
    [ObservableProperty] private TimeSpan _TimespanRunning;
    [ObservableProperty] private TimeSpan _TimespanLastSignal;
    [ObservableProperty] private TimeSpan _TimespanUpdate;

    public ObservableCollection<HostModuleCommandData> Commands { get; } = [];
    public ObservableCollection<HostModuleRequestData> Requests { get; } = [];

    /// <summary>
    /// Text the command and request lists are filtered with.
    /// </summary>
    [ObservableProperty]
    private string _InteractionFilter = string.Empty;

    public event ExecuteCommandEventHandler? CommandExecutionRequested;
    public event ExecuteRequestEventHandler? RequestExecutionRequested;
    public event EventHandler<string>? FilterUpdateRequested;

    public void AddCommands(IEnumerable<HostModuleCommandData> commands)
    {
        foreach (var command in commands) Commands.Add(command);
    }

    public void AddRequests(IEnumerable<HostModuleRequestData> requests)
    {
        foreach (var request in requests) Requests.Add(request);
    }

    public void UpdateFilter(string filterText)
    {
        InteractionFilter = filterText ?? string.Empty;
    }

    [RelayCommand]
    private void RequestFilterUpdate(string filterText) => FilterUpdateRequested?.Invoke(this, filterText);

    [RelayCommand]
    private async Task ExecuteCommand(HostModuleCommandData command)
    {
        if (command is null || CommandExecutionRequested is null) return;
        await CommandExecutionRequested.Invoke(this, new HostModuleCommandExecutionRequestedEventArgs(command.Name, command.GetArgumentValues()));
    }

    [RelayCommand]
    private async Task ExecuteRequest(HostModuleRequestData request)
    {
        if (request is null || RequestExecutionRequested is null) return;
        await RequestExecutionRequested.Invoke(this, new HostModuleRequestExecutionRequestedEventArgs(request.Name, request.GetArgumentValues()));
    }
}

/// <summary>
/// A command or request a module offers, with its arguments as the user fills them in.
/// </summary>
public abstract class HostModuleInteractionData : ObservableObject
{
    public string Name { get; set; } = string.Empty;
    public string Description { get; set; } = string.Empty;
    public ObservableCollection<HostModuleInteractionArgumentData> Arguments { get; } = [];

    public void SetArguments(IEnumerable<HostModuleInteractionArgumentData> arguments)
    {
        Arguments.Clear();
        foreach (var argument in arguments) Arguments.Add(argument);
    }

    public List<HostModuleInteractionArgumentValue> GetArgumentValues() => Arguments.Select(x => x.AsResult()).ToList();
}

public class HostModuleCommandData : HostModuleInteractionData
{
}

public class HostModuleRequestData : HostModuleInteractionData
{
}

/// <summary>
/// The interaction (command or request name) and the argument values to send.
/// </summary>
public class HostServiceInteractionExecutionRequestedEventArgs(string interaction, IEnumerable<HostModuleInteractionArgumentValue> arguments) : EventArgs
{
    public string Interaction { get; } = interaction;
    public IEnumerable<HostModuleInteractionArgumentValue> Arguments { get; } = arguments;
}

public class HostModuleCommandExecutionRequestedEventArgs(string interaction, IEnumerable<HostModuleInteractionArgumentValue> arguments)
    : HostServiceInteractionExecutionRequestedEventArgs(interaction, arguments)
{
}

public class HostModuleRequestExecutionRequestedEventArgs(string interaction, IEnumerable<HostModuleInteractionArgumentValue> arguments)
    : HostServiceInteractionExecutionRequestedEventArgs(interaction, arguments)
{
}
