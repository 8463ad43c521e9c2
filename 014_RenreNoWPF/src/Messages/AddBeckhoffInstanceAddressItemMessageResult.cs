/*
 * Holds two outcome flags and the list of added blocks.
 */
using System.Collections.Generic;
using SiMon_Classes;

namespace RenreNo.WPF.Messages
{
    public class AddBeckhoffInstanceAddressItemMessageResult
    {
        public bool Success { get; set; }
        public bool WasCancelled { get; set; }

        /// <summary>
        /// Starts empty and cannot be reassigned.
        /// </summary>
        public List<SiMon_Classes.clsConfigBeckhoffBlock> AddedItems { get; }=new();
    }
}
