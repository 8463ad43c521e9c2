/*
 * Lists the three dialog button choices as fixed integer codes.
 */
namespace SiMon_Common.Messages.Async
{
    public enum YesNoCancelDialogButtonFocus
    {
        /// <summary>
        /// Zero is Negative here but Cancel in YesNoCancelDialogResult, so convert by name rather
        /// than by cast.
        /// </summary>
        Negative = 0,
        Positive = 1,
        Cancel = 2,
    }
}
