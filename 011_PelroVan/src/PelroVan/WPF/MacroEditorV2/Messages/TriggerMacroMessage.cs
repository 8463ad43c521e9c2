/*
 * Message that identifies either a macro or a macro template, by object or only by name, together
 * with a trigger text and a flag for whether a trigger is requested. Four factories pick one of
 * three private constructors; each sets only the properties for its kind, so the other kind's
 * object and name stay null. MacroType tells receivers which set to read, and OnlyNamesAreSet
 * marks that no object was given.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    public class TriggerMacroMessage : IMessage
    {
        public clsMacro Macro { get; }

        public clsMacroVorlage Template { get; }

        public string MacroName { get; }

        public string TemplateName { get; }

        public ManualMacroInvokeType MacroType { get; }

        public string Trigger { get; }

        public bool RequestTrigger { get; }

        public bool OnlyNamesAreSet { get; }


        private TriggerMacroMessage(clsMacro macro, bool requestTrigger, string trigger = "")
        {
            // Reads sName first, so a null macro throws before anything is stored.
            MacroName = macro.sName;
            Macro = macro;
            RequestTrigger = requestTrigger;
            // A null trigger becomes an empty string in every constructor, so Trigger is never
            // null.
            Trigger = trigger ?? "";
            MacroType = ManualMacroInvokeType.macro;
        }

        private TriggerMacroMessage(clsMacroVorlage macro, bool requestTrigger, string trigger = "")
        {
            TemplateName = macro.sName;
            Template = macro;

            RequestTrigger = requestTrigger;
            Trigger = trigger ?? "";
            MacroType = ManualMacroInvokeType.macrovorlage;
        }

        private TriggerMacroMessage(string macroName, ManualMacroInvokeType type, bool requestTrigger, string trigger = "")
        {
            RequestTrigger = requestTrigger;
            Trigger = trigger ?? "";
            MacroType = type;
            OnlyNamesAreSet = true;

            // A type other than macro or macrovorlage sets no name, leaving both name properties
            // null.
            switch (type)
            {
                case ManualMacroInvokeType.macro:
                    MacroName = macroName;
                    break;
                case ManualMacroInvokeType.macrovorlage:
                    TemplateName = macroName;
                    break;
                default:
                    break;
            }
        }

        public static TriggerMacroMessage ForMacro(clsMacro macro, bool requestTrigger, string trigger = "")
            => new TriggerMacroMessage(macro, requestTrigger, trigger);

        public static TriggerMacroMessage ForMacro(string macroName, bool requestTrigger, string trigger = "")
            => new TriggerMacroMessage(macroName, ManualMacroInvokeType.macro, requestTrigger, trigger);

        public static TriggerMacroMessage ForTemplate(clsMacroVorlage macro, bool requestTrigger, string trigger = "")
            => new TriggerMacroMessage(macro, requestTrigger, trigger);

        public static TriggerMacroMessage ForTemplate(string macroName, bool requestTrigger, string trigger = "")
            => new TriggerMacroMessage(macroName, ManualMacroInvokeType.macrovorlage, requestTrigger, trigger);
    }
}
