/*
 * Pairs a clsDataKonfig, exposed as Variable, with the EditorVariableAction to apply to it. Like
 * the function-action arguments, it does not derive from EventArgs.
 */
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Enums;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class EditorVariableActionEventArgs
    {
        public EditorVariableActionEventArgs(clsDataKonfig datakonfig, EditorVariableAction action)
        {
            this.Variable = datakonfig;
            this.Action = action;
        }

        public clsDataKonfig Variable { get; }

        public EditorVariableAction Action { get; }
    }
}
