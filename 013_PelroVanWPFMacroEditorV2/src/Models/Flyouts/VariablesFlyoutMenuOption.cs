/*
 * One button of the variables flyout: its icon, caption and the VariablesFlyoutAction it triggers,
 * all fixed at construction. No Add extension is defined beside it, so a list of these options
 * takes finished instances.
 */
using MahApps.Metro.IconPacks;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;

namespace PelroVan.WPF.MacroEditorV2.Models.Flyouts
{
    public class VariablesFlyoutMenuOption
    {
        public VariablesFlyoutMenuOption(PackIconForkAwesomeKind buttonIcon, string buttonText, VariablesFlyoutAction action)
        {
            this.ButtonIcon = buttonIcon;
            this.ButtonText = buttonText;
            this.FlyoutAction = action;
        }

        public PackIconForkAwesomeKind ButtonIcon { get; }

        public string ButtonText { get; }

        public VariablesFlyoutAction FlyoutAction { get; }
    }
}
