using System.Windows.Input;
using CommunityToolkit.Mvvm.Messaging.Messages;

namespace PelroVan.WPF.Messages.Async
{
    /// <summary>
    /// A key press passed on to the recipients; they reply whether they handled it.
    /// </summary>
    public class KeyPressMessageAsync(KeyEventArgs keyPressArgs) : AsyncRequestMessage<bool>
    {
        public KeyEventArgs KeyPressArgs { get; } = keyPressArgs;
    }
}
