/*
 * Common base for the editor flyouts. It supplies a default header, icon, close check and
 * initialisation, which subclasses override. It also holds the workspace manager, which arrives
 * through a SetWorkspaceManagerMessage or a direct RegisterWorkspaceManager call; whichever comes
 * last wins.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.IconPacks;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
    public abstract class MenuFlyoutViewModel : ObservableRecipient, IFlyoutViewModel, IRecipient<SetWorkspaceManagerMessage>
    {
        protected MenuFlyoutViewModel()
        {
        }

        protected MenuFlyoutViewModel(IMessenger messenger) : base(messenger)
        {
            // Activating an ObservableRecipient registers it for its IRecipient handlers, so
            // Receive gets called; the parameterless constructor skips this.
            IsActive = true;
        }

        public IEditorWorkspaceManager? WorkspaceManager { get; protected set; }
        public virtual string FlyoutHeader => "";
        public virtual PackIconForkAwesomeKind FlyoutHeaderIcon => PackIconForkAwesomeKind.None;
        /// <summary>
        /// By default, closing is always allowed and initialisation accepts any data.
        /// </summary>
        public virtual Task<bool> CanClose() => Task.FromResult(true);
        public virtual Task<bool> InitialiseFlyoutData(object? data = null) => Task.FromResult(true);
        public void Receive(SetWorkspaceManagerMessage message)
        {
            WorkspaceManager = message.Manager;
        }
        public void RegisterWorkspaceManager(IEditorWorkspaceManager workspaceManager)
        {
            WorkspaceManager = workspaceManager;
        }
    }
}
