/*
 * Base view model for a flyout menu that holds the observable state of the current flyout,
 * including its header, icon, open flag and top margin. Construction switches on messenger
 * registration. The close command hands off to the derived class's AttemptToCloseFlyout. A
 * ChangeFlyoutMarginMessage swaps the margin between two fixed thicknesses, and is filtered to the
 * active workspace only when a workspace manager exists.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.IconPacks;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;
using System.Threading.Tasks;
using System.Windows;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
    public abstract partial class FlyoutMenuViewModel : ObservableRecipient, IFlyoutMenuViewModel, IRecipient<ChangeFlyoutMarginMessage>
    {
        protected FlyoutMenuViewModel(IMessenger messenger) : base(messenger)
        {
            // Setting IsActive to true makes ObservableRecipient register this instance's
            // IRecipient handlers with the messenger; without this, Receive is never called.
            IsActive = true;
        }

        #region Properties

        [ObservableProperty]
        private IFlyoutViewModel? _CurrentFlyout;
        [ObservableProperty]
        private EditorSettingsFlyoutMenuType _CurrentFlyoutType;
        [ObservableProperty]
        private bool _IsFlyoutOpen;
        [ObservableProperty]
        private string _CurrentFlyoutHeader = string.Empty;
        [ObservableProperty]
        private PackIconForkAwesomeKind _CurrentFlyoutHeaderIcon;
        [ObservableProperty]
        private Thickness _FlyoutMargin = _DefaultFlyoutMargin;

        protected static readonly Thickness _DefaultFlyoutMargin = new Thickness(0, 41, 0, 32);
        /// <summary>
        /// The top inset grows from 41 to 81, which leaves 40 more units of room for the second
        /// bar.
        /// </summary>
        protected static readonly Thickness _FlyoutMarginWithSecondBar = new Thickness(0, 81, 0, 32);

        #endregion

        #region Commands

        /// <summary>
        /// The generated CloseFlyoutCommand discards the bool that AttemptToCloseFlyout returns.
        /// </summary>
        [RelayCommand]
        private async Task CloseFlyout()
        {
            await AttemptToCloseFlyout();
        }

        #endregion

        #region Messages

        public void Receive(ChangeFlyoutMarginMessage message)
        {
            IEditorWorkspace? workspace = message.Workspace;
            // Without a workspace manager, every message applies. With one, messages from
            // workspaces other than the active one are ignored.
            if (HasWorkspaceManager() && !CurrentWorkspaceIsActive(workspace)) return;

            FlyoutMargin = message.HasSecondBar
                ? _FlyoutMarginWithSecondBar
                : _DefaultFlyoutMargin;
        }

        #endregion

        #region Protected Members

        protected abstract Task<bool> AttemptToCloseFlyout();
        protected abstract bool HasWorkspaceManager();
        protected abstract bool CurrentWorkspaceIsActive(IEditorWorkspace workspace);

        #endregion
    }
}
