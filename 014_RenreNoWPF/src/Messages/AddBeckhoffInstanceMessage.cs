using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;



namespace RenreNo.WPF.Messages
{
    /// <summary>
    /// Show a dialog to add a new Beckhoff instance to the list of Beckhoff instances.
    /// The class <see cref="T:RenreNo.WPF.ViewModels.AddBeckhoffInstanceDialogViewModel"/> handles this request and returns the results in the <see cref="AddBeckhoffInstanceMessageResult"/> object.
    /// </summary>
    public class AddBeckhoffInstanceMessage : RequestMessage<AddBeckhoffInstanceMessageResult>, IMessage
    {
        
        /// <summary>
        /// This message carries no input. The sender reads the reply from Response, and reading it
        /// when no handler replied throws.
        /// </summary>
        public AddBeckhoffInstanceMessage()
        {
          
        }
    }
}
