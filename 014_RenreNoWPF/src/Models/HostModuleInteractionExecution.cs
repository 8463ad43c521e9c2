/*
 * Tracks one interaction, a command or a request, sent to host modules. A subclass receives its
 * work as a delegate through SetCommandTask or SetRequestTask. StartExecution optionally waits,
 * writes progress messages newest-first, awaits the delegate and then sets Success and HasFinished
 * for binding. Cancel is enabled only after EnableCancel supplies a token source. Both Cancel and
 * Close raise WantsToClose so that a listener can dismiss the interaction.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using System.Collections.ObjectModel;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace RenreNo.WPF.Models;

public abstract partial class HostModuleInteractionExecution : ObservableObject
{
	protected CancellationTokenSource? _TokenSource;

	public List<HostModuleData> HostModules { get; } = [];
	public ObservableCollection<ProgressArgs> Progress { get; } = [];

	protected HostModuleInteractionExecution(string interaction, IEnumerable<HostModuleInteractionArgumentValue>? arguments = null)
	{
		Interaction = interaction;
		Arguments = arguments;
	}

	public string Interaction { get; }
	public IEnumerable<HostModuleInteractionArgumentValue>? Arguments { get; }

	[ObservableProperty]
	private bool _HasFinished = false;
	[ObservableProperty]
	private bool _Success = false;
	[ObservableProperty]
	[NotifyCanExecuteChangedFor(nameof(CancelCommand))]
	private bool _CanCancel = false;

	public Progress<ProgressArgs> GetProgressTracker()
	{
		// Progress<T> runs its handler on the synchronization context captured when it is created,
		// and inserting at index 0 keeps the newest entry on top.
		return new Progress<ProgressArgs>(x => Progress.Insert(0, x));
	}

	public void EnableCancel(CancellationTokenSource tokenSource)
	{
		CanCancel = true;
		_TokenSource = tokenSource;
	}

	[RelayCommand(CanExecute = nameof(CanCancel))]
	public async Task Cancel()
	{
		// Guards direct calls to the method, which bypass the command's CanExecute check.
		if (!CanCancel) return;

		// Signals cancellation to whatever holds the token source given to EnableCancel, then asks
		// listeners to close.
		_TokenSource?.CancelAsync();
		await Close();
	}

	[RelayCommand]
	private async Task Close()
	{
		// With no subscriber, closing does nothing.
		if(WantsToClose is null) return;
		await WantsToClose.Invoke(this, EventArgs.Empty);
	}

	public event WantsToClose? WantsToClose;
	public abstract Task<bool> StartExecution(int delayInMs = 0);
}

public class HostModuleCommandExecution : HostModuleInteractionExecution
{
	/// <summary>
	/// Until SetCommandTask is called, execution reports failure.
	/// </summary>
	private Func<Task<bool>> _CommandTask = () => Task.FromResult(false);

	public HostModuleCommandExecution(HostModuleData hostModule, string command, IEnumerable<HostModuleInteractionArgumentValue>? arguments = null) : base(command, arguments)
	{
		HostModules.Add(hostModule);
	}	
	public HostModuleCommandExecution(IEnumerable<HostModuleData> hostModules, string command, IEnumerable<HostModuleInteractionArgumentValue>? arguments = null) : base(command, arguments)
	{
		HostModules.AddRange(hostModules);
	}

	public void SetCommandTask(Func<Task<bool>> commandTask)
	{
		_CommandTask = commandTask;
	}

	public override async Task<bool> StartExecution(int delayInMs = 0)
	{
		// Reset first, so a repeated start shows the running state again.
		HasFinished = false;
		if (delayInMs > 0)
		{
			var timespan = TimeSpan.FromMilliseconds(delayInMs);
			// For example, 2500 ms gives "Beginning command execution in 2.5 seconds".
			var seconds = timespan.TotalSeconds;
			Progress.Insert(0, ProgressArgs.InfoMessage($"Beginning command execution in {seconds} seconds"));
			await Task.Delay(delayInMs);
		}
		// Names are sorted, so modules "B" and "A" are listed as "A, B".
		var modulesString = string.Join(", ", HostModules.OrderBy(x => x.ModuleName).Select(x => x.ModuleName));
		Progress.Insert(0, ProgressArgs.InfoMessage($"Sending command '{Interaction}' to services: {modulesString}"));
		var task = _CommandTask.Invoke();
		// If the delegate throws, the exception propagates and HasFinished stays false.
		Success = await task;
		HasFinished = true;
		return Success;
	}
}
public partial class HostModuleRequestExecution : HostModuleInteractionExecution
{
	/// <summary>
	/// Until SetRequestTask is called, the result is null and execution reports failure.
	/// </summary>
	private Func<Task<object?>> _RequestTask = () => Task.FromResult<object?>(null);

	public HostModuleRequestExecution(HostModuleData hostService, string request, IEnumerable<HostModuleInteractionArgumentValue>? arguments = null) : base(request, arguments)
	{
		HostModules.Add(hostService);
	}

	[ObservableProperty]
	private bool _HasResult = false;
	[ObservableProperty]
	private object? _Result = null;

	public void SetRequestTask(Func<Task<object?>> RequestTask)
	{
		_RequestTask = RequestTask;
	}

	public override async Task<bool> StartExecution(int delayInMs = 0)
	{
		HasFinished = false;
		if (delayInMs > 0)
		{
			var timespan = TimeSpan.FromMilliseconds(delayInMs);
			var seconds = timespan.TotalSeconds;
			Progress.Insert(0, ProgressArgs.InfoMessage($"Beginning request execution in {seconds} seconds"));
			await Task.Delay(delayInMs);
		}

		var modulesString = string.Join(", ", HostModules.OrderBy(x => x.ModuleName).Select(x => x.ModuleName));
		Progress.Insert(0, ProgressArgs.InfoMessage($"Sending request '{Interaction}' to modules: {modulesString}"));
		var task = _RequestTask.Invoke();
		var taskResult = await task;		
		Result = taskResult;
		// A null result counts as failure, so HasResult and Success always match after a run.
		HasResult = taskResult is not null;
		Success = taskResult is not null;
		HasFinished = true;
		return Success;
	}
}
