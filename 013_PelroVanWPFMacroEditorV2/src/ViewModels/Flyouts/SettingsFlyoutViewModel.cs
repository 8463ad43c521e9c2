/*
 * Shows one editor-settings flyout panel at a time and swaps its content among view models
 * supplied by a manager service. Open messages and the SwitchFlyout command both go through
 * HandleFlyoutSwitching. It looks the flyout up by type and lets it initialise with an optional
 * payload. Only on success does it copy the flyout, header, icon and type into bindable
 * properties. Closing asks the current flyout's CanClose, unless the close message asks to skip
 * checks.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.IconPacks;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using System;
using System.Threading.Tasks;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
	public partial class SettingsFlyoutViewModel : FlyoutMenuViewModel, ISettingsFlyoutMenuViewModel, IRecipient<ChangeFlyoutMarginMessage>, IRecipient<OpenEditorSettingsFlyoutMessage>, IRecipient<CloseEditorSettingsFlyoutMessage>
	{
		private readonly IEditorSettingsFlyoutViewModelManagerService _FlyoutViewModelManagerService;

		[ObservableProperty]
		private IFlyoutViewModel _CurrentFlyout;

		[ObservableProperty]
		private EditorSettingsFlyoutMenuType _CurrentFlyoutType;

		[ObservableProperty]
		private bool _IsFlyoutOpen;

		[ObservableProperty]
		private string _CurrentFlyoutHeader = string.Empty;

		[ObservableProperty]
		private PackIconForkAwesomeKind _CurrentFlyoutHeaderIcon;

		public SettingsFlyoutViewModel(IEditorSettingsFlyoutViewModelManagerService flyoutViewModelManagerService, IMessenger messenger) : base(messenger)
		{
			_FlyoutViewModelManagerService = flyoutViewModelManagerService;

			// Activates the view model as a recipient straight away, before any open or close
			// message can arrive.
			IsActive = true;

			// Starts from the service's empty view model, so CurrentFlyout has a value before any
			// real flyout is chosen.
			CurrentFlyout = _FlyoutViewModelManagerService.EmptyViewModel;
		}

		public async void Receive(OpenEditorSettingsFlyoutMessage message)
		{
			// A failed lookup or initialisation sets IsFlyoutOpen to false, so an already open
			// panel closes while CurrentFlyout still holds the previous flyout.
			IsFlyoutOpen = await HandleFlyoutSwitching(message.MenuType, message.Payload);
		}

		public async void Receive(CloseEditorSettingsFlyoutMessage message)
		{
			if (!IsFlyoutOpen) return;
			if (CurrentFlyout is null) return;

			if (message.CloseWithoutAnyChecks)
			{
				IsFlyoutOpen = false;

				return;
			}

			var canClose = await CurrentFlyout.CanClose();

			// The panel stays open when the flyout's CanClose returns false.
			IsFlyoutOpen = !canClose;
		}

		[RelayCommand]
		private async Task SwitchFlyout(EditorSettingsFlyoutMenuType type)
		{
			IsFlyoutOpen = await HandleFlyoutSwitching(type);
		}

		private async Task<bool> HandleFlyoutSwitching(EditorSettingsFlyoutMenuType type, object payload = null)
		{
			var flyout = _FlyoutViewModelManagerService.GetFlyoutByType(type);

			// Both early returns happen before any property is assigned, so the header, icon and
			// type of the previous flyout stay in place.
			if (flyout is null) return false;

			var couldInitialise = await flyout.InitialiseFlyoutData(payload);

			if (!couldInitialise) return false;

			CurrentFlyout = flyout;
			CurrentFlyoutHeader = flyout.FlyoutHeader;
			CurrentFlyoutHeaderIcon = flyout.FlyoutHeaderIcon;
			CurrentFlyoutType = type;

			return true;
		}

		protected override async Task<bool> AttemptToCloseFlyout()
		{
			var flyout = CurrentFlyout;
			if (flyout == null) { IsFlyoutOpen = false; return true; }

			var canClose = await flyout.CanClose();
			IsFlyoutOpen = !canClose;
			// Reports true only when the flyout agreed to close.
			return !IsFlyoutOpen;
		}

		protected override bool HasWorkspaceManager() => false;
		protected override bool CurrentWorkspaceIsActive(IEditorWorkspace workspace) => false;
	}
}
