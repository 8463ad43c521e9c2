/*
 * Base event data that always exposes the affected clsDataKonfig objects as a list, whether one
 * object or many were passed.
 */
using SiMon_Classes;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class DatakonfigEventArgs : System.EventArgs
    {
        public List<clsDataKonfig> DataKonfigs { get; }

        public DatakonfigEventArgs(clsDataKonfig dk)
        {
            this.DataKonfigs = new List<clsDataKonfig>() { dk };
        }

        public DatakonfigEventArgs(List<clsDataKonfig> dks)
        {
            // The caller's list reference is stored directly, so later changes to that list are
            // visible here.
            this.DataKonfigs = dks;
        }
    }
}
