/*
 * Message carrying one flag that turns toasts on or off; defaults to on.
 */
using SiMon_Common.Interfaces;

namespace RenreNo.WPF.Messages
{
    public class ActivateDeactivateToastsMessage(bool activate = true) : IMessage
    {
        public bool Activate { get; } = activate;
    }
}
