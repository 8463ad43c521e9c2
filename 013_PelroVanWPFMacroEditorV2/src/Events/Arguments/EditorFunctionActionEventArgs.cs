/*
 * Pairs a clsMacroVorlage with the EditorFunctionAction requested for it. Both values are fixed at
 * construction, and the class does not derive from EventArgs.
 */
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Enums;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class EditorFunctionActionEventArgs
    { 
        public EditorFunctionActionEventArgs(clsMacroVorlage template, EditorFunctionAction action)
        {
            this.Template = template;
            this.Action = action;
        }

        public clsMacroVorlage Template { get; }

        public EditorFunctionAction Action { get; }
    }
}
