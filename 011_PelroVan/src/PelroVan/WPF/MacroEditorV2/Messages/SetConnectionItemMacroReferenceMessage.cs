/*
 * Message carrying trigger macros in a list of its own, filled from the caller's list.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    public class SetConnectionItemMacroReferenceMessage
    {
        public List<DataKonfigTriggerMacro> TriggerMacros { get; }

        public SetConnectionItemMacroReferenceMessage(List<DataKonfigTriggerMacro> triggerMacros)
        {
            TriggerMacros = new();

            // A null argument yields an empty list rather than null.
            if (triggerMacros is not null)
                TriggerMacros.AddRange(triggerMacros);
        }
    }
}
