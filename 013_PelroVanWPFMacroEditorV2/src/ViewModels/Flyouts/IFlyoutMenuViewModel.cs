/*
 * Shared state of a flyout menu: the open flag, the current flyout with its header and icon, a
 * margin that responds to ChangeFlyoutMarginMessage, and an asynchronous close command.
 */
using System.Windows;

using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;

using MahApps.Metro.IconPacks;

using PelroVan.WPF.MacroEditorV2.Messages;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
    public interface IFlyoutMenuViewModel : IRecipient<ChangeFlyoutMarginMessage>
    {
        bool IsFlyoutOpen { get; set; }

        IFlyoutViewModel CurrentFlyout { get; set; }

        PackIconForkAwesomeKind CurrentFlyoutHeaderIcon { get; set; }

        string CurrentFlyoutHeader { get; set; }

        /// <summary>
        /// FlyoutMargin has only a getter here, so this interface offers no way to set it directly.
        /// </summary>
        Thickness FlyoutMargin { get; }

        IAsyncRelayCommand CloseFlyoutCommand { get; }
    }
}
