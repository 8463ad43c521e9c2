/*
 * Lists the three dialog outcomes as fixed integer codes.
 */
namespace SiMon_Common.Messages.Async
{
    public enum YesNoCancelDialogResult
    {
        /// <summary>
        /// Cancel is zero, so an uninitialised or default value of this enum reads as Cancel.
        /// </summary>
        Cancel = 0,
        Yes = 1,
        No = 2,
    }
}
