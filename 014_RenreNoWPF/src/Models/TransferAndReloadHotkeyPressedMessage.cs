/*
 * Empty record sent as a signal; all instances compare equal.
 */
namespace RenreNo.WPF.Models
{
    public record TransferAndReloadHotkeyPressedMessage
    {
    }
}
