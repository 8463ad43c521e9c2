/*
 * Contract for a single flyout page: its header text and icon, registration of a workspace manager
 * either directly or by message, and asynchronous setup and close checks.
 */
using System.Threading.Tasks;

using CommunityToolkit.Mvvm.Messaging;

using MahApps.Metro.IconPacks;

using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
    public interface IFlyoutViewModel : IRecipient<SetWorkspaceManagerMessage>
    {
        string FlyoutHeader { get; }

        PackIconForkAwesomeKind FlyoutHeaderIcon { get; }
        void RegisterWorkspaceManager(IEditorWorkspaceManager workspaceManager);

        /// <summary>
        /// Both asynchronous members return a bool, and data is optional with a default of null.
        /// </summary>
        Task<bool> InitialiseFlyoutData(object data = null);

        Task<bool> CanClose();
    }
}
