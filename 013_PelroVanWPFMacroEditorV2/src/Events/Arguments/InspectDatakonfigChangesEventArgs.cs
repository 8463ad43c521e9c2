/*
 * Adds no members to DatakonfigEventArgs, so only its type distinguishes it from the base class.
 */
using SiMon_Classes;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class InspectDatakonfigChangesEventArgs : DatakonfigEventArgs
    {       
        /// <summary>
        /// The parameterless form starts with an empty list, so DataKonfigs is not null.
        /// </summary>
        public InspectDatakonfigChangesEventArgs() : base(new List<clsDataKonfig>()){ }

        public InspectDatakonfigChangesEventArgs(clsDataKonfig dk) : base(dk){ }

        public InspectDatakonfigChangesEventArgs(List<clsDataKonfig> dks) : base(dks){ }
    }
}
