/*
 * Record message that carries a list of DataKonfigTriggerMacro entries.
 */
using PelroVan.WPF.MacroEditorV2.Models;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    public record class RefreshItemReferencesMessage(List<DataKonfigTriggerMacro> TriggerMacros);
}
