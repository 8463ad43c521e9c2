/*
 * Translates key presses into application actions: saving the current item or all items of the
 * active view model, running its debug command, asking for unsaved changes to be saved, and
 * reloading the host. HandleHotkey picks the action from the key and the modifier flags and
 * returns true once a case matched. Actions reach either the active view model from
 * IViewModelService, when it implements the matching save interface, or other parts of the
 * application as messages sent through the messenger supplied by IMessageService.
 */
using System.Diagnostics;
using System.Threading.Tasks;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Enums;
using SiMon_Common.Messages.Async;
using SiMon_Common.Models;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using RenreNo.WPF.ViewModels;

namespace RenreNo.WPF.Services;

public class HotkeyService
{
	private readonly DevOpsCache _Cache;
	private readonly InstanceSettings _InstanceSettings;
	private readonly IMessageService _MessageService;
	private readonly IViewModelService _ViewModelService;
	
	private readonly IMessenger _Messenger;
	
	public HotkeyService(DevOpsCache cache, InstanceSettings instanceSettings, IMessageService messageService, IViewModelService viewModelService)
	{
		_Cache = cache;
		_InstanceSettings = instanceSettings;
		_MessageService = messageService;
		_ViewModelService = viewModelService;
		
		_Messenger = _MessageService.GetMessenger();
	}
	
	public IMessenger GetMessenger() => _Messenger;

	/// <summary>
	/// The cases are checked in order, and each returns true after its awaited action, whether or
	/// not anything was actually done.
	/// </summary>
	public async Task<bool> HandleHotkey(System.Windows.Input.Key key, bool ctrlPressed, bool shiftPressed,
		bool altPressed)
	{
		switch (key)
		{
			// Shift+S without Ctrl also matches here and returns true, but HandleSaveKeyPress acts
			// only when Ctrl is pressed.
			case System.Windows.Input.Key.S when ctrlPressed || shiftPressed:
				await HandleSaveKeyPress(ctrlPressed, shiftPressed);
				return true;
			case System.Windows.Input.Key.D when altPressed && ctrlPressed && shiftPressed:
				Trace.TraceInformation("Ctrl + Shift + Alt + D recognized");
				await HandleDebugKeyboardKeyPress();
				return true;
			case System.Windows.Input.Key.L when ctrlPressed && shiftPressed:
				Trace.TraceInformation("Ctrl + Shift + L recognized");
				await HandleTrySavingUnsavedChanges();
				return true;
			// Only Ctrl is checked, so Ctrl+Shift+R and Ctrl+Alt+R also trigger a reload.
			case System.Windows.Input.Key.R when ctrlPressed:
				Trace.TraceInformation("Ctrl + R recognized");
				await HandleReloadHostKeyPress();
				return true;
		}

		return false;
	}

	private async Task HandleSaveKeyPress(bool ctrlPressed, bool shiftPressed)
	{
		if (ctrlPressed)
		{
			var vmService = _ViewModelService;
			var vm = vmService.ActiveViewModel;

			if (vm == null)
				return;

			if (shiftPressed)
			{
				Trace.TraceInformation("Ctrl + Shift + S recognized");
				await CallSaveAllItemsForViewModel(vm);
			}
			else
			{
				Trace.TraceInformation("Ctrl + S recognized");
				await CallSaveCurrentItemForViewModel(vm);
			}
		}
	}

	private async Task HandleDebugKeyboardKeyPress()
	{
		// Any exception from the toast or the debug command is swallowed, so the hotkey never
		// fails.
		try
		{
			await _MessageService.SendToastMessage("(⌐■_■)");
			var debugCommand = _ViewModelService.ActiveViewModel?.DebugCommand;
			if (debugCommand != null)
			{
				if (debugCommand.CanExecute(null))
					await debugCommand.ExecuteAsync(null);
			}
		}
		catch
		{
			// ignored
		}
	}

	private async Task HandleTrySavingUnsavedChanges()
	{
		var message = new TrySavingUnsavedChangesMessageAsync();
		var messenger = _MessageService.GetMessenger();
		await messenger.Send(message);
	}

	private async Task HandleReloadHostKeyPress()
	{
		// Basic DevOps instances get a transfer-and-reload message instead. When the settings are
		// null the comparison is false and the host reload is sent.
		if (_InstanceSettings?.DevOpsType.IsBasicDevOps() == true)
		{
			_Messenger.Send(new TransferAndReloadHotkeyPressedMessage());
			return;
		}

		await _MessageService.SendHostReloadMessage(_Cache.Identifier, true, reason: "hotkey");
	}

	private async Task CallSaveCurrentItemForViewModel(DevOpsViewModelBase vm)
    {
    	Debug.WriteLine("Attempt to call save current item command for current viewmodel");
    	if (vm is not ICanSaveCurrent canSaveCurrentItemViewModel)
    	{
    		Debug.WriteLine("Current view does not support saving current item");
    		return;
    	}
    
    	await canSaveCurrentItemViewModel.SaveCurrent();
    }

	private async Task CallSaveAllItemsForViewModel(DevOpsViewModelBase vm)
	{
		Debug.WriteLine("Attempt to call save all items command for current viewmodel");
		if (vm is not ICanSaveAll canSaveAllItemsViewModel)
		{
			Debug.WriteLine("Current view does not support saving all items");
			return;
		}

		// Schema and resource view models are saved together through a broadcast message instead
		// of their own SaveAll.
		switch (canSaveAllItemsViewModel)
		{
			case XamlSchemasViewModel or ResourcesViewModelBase:
				await SaveAllSchemaViewModels();
				break;
			default:
				await canSaveAllItemsViewModel.SaveAll();
				return;
		}
	}

	private async Task SaveAllSchemaViewModels()
	{
		var messenger = _MessageService.GetMessenger();
		var message = new SaveSchemaViewModelsMessageAsync();
		await messenger.Send(message);
	}
}
