using System.Windows.Controls;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Messages;

namespace PelroVan.WPF.MacroEditorV2.Controls.Base
{
    /// <summary>
    /// Base of every control of the editor (workspace, items, IO elements, lines, settings panels):
    /// property change notification for the [ObservableProperty] fields of the subclasses, the messenger
    /// the item talks through, its ID and list name, and its hover/selection status.
    /// </summary>
    [ObservableObject]
    public partial class EditorItemBase : UserControl
    {
        public EditorItemBase()
        {
        }

        public EditorItemBase(IMessenger messenger)
        {
            ControlMessenger = messenger;
        }

        /// <summary>
        /// Messenger shared by the controls of one editor
        /// </summary>
        public IMessenger ControlMessenger { get; set; }

        /// <summary>
        /// Same as <see cref="ControlMessenger"/>
        /// </summary>
        protected IMessenger Messenger => ControlMessenger;

        /// <summary>
        /// Shows the message to the user as a toast
        /// </summary>
        protected void SendMessage(string message)
        {
            ControlMessenger?.Send(new ToastMessage(false, message));
        }

        /// <summary>
        /// Identifier of the item (the ID of its cached data)
        /// </summary>
        [ObservableProperty]
        private string _ID = "";

        /// <summary>
        /// Name the item is listed under (traces, activity log)
        /// </summary>
        [ObservableProperty]
        private string _ListName = "";

        /// <summary>
        /// Current hover/selection status
        /// </summary>
        public EditorItemStatus CurrentStatus { get; private set; }

        /// <summary>
        /// Sets the status; <see cref="CurrentStatusChanged"/> runs when it differs from the current one
        /// </summary>
        public virtual void SetStatus(EditorItemStatus status)
        {
            var oldValue = CurrentStatus;
            CurrentStatus = status;
            OnPropertyChanged(nameof(CurrentStatus));
            if (oldValue != status)
                CurrentStatusChanged(oldValue, status);
        }

        /// <summary>
        /// Called after <see cref="CurrentStatus"/> has changed
        /// </summary>
        public virtual void CurrentStatusChanged(EditorItemStatus oldValue, EditorItemStatus newValue)
        {
        }
    }
}
