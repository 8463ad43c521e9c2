/*
 * Message type with no members; only its type carries meaning.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    public class SetMacroItemOutputDKsMessage
    {
    }
}
