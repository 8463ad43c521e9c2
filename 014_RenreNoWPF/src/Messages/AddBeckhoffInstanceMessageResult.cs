/*
 * Holds two outcome flags and the single added instance.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Messages
{
    public class AddBeckhoffInstanceMessageResult
    {
        public bool Success { get; set; }
        public bool WasCancelled { get; set; }
        /// <summary>
        /// Left null unless set.
        /// </summary>
        public clsConfigBeckhoffNet AddedItem { get; set; }
    }
}
