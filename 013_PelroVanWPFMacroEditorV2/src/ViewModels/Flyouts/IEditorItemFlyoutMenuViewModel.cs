/*
 * Item flyout menu contract that also receives margin, open-flyout and workspace-manager messages
 * and can take a workspace manager directly.
 */
using CommunityToolkit.Mvvm.Messaging;

using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
    public interface IEditorItemFlyoutMenuViewModel : IFlyoutMenuViewModel
        , IRecipient<ChangeFlyoutMarginMessage>
        , IRecipient<OpenEditorItemFlyoutMessage>
        , IRecipient<SetWorkspaceManagerMessage>
    {
        void RegisterWorkspaceManager(IEditorWorkspaceManager manager);
    }
}
