/*
 * Describes one button of the page flyout menu: its icon, caption and the PageFlyoutAction it
 * triggers, none of which can change after construction. The extensions add three-argument Add
 * overloads to the list, so menus can be declared as collection initializers of raw values.
 */
using MahApps.Metro.IconPacks;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Models.Flyouts
{
    public class PageFlyoutMenuOption
    {
        public PageFlyoutMenuOption(PackIconForkAwesomeKind buttonIcon, string buttonText, PageFlyoutAction action)
        {
            this.ButtonIcon = buttonIcon;
            this.ButtonText = buttonText;
            this.FlyoutAction = action;
        }

        public PackIconForkAwesomeKind ButtonIcon { get; }

        public string ButtonText { get; }

        public PageFlyoutAction FlyoutAction { get; }
    }

    public static class PageFlyoutMenuOptionExtensions
    {
        /// <summary>
        /// With this overload, an initializer entry { icon, text, action } builds a
        /// PageFlyoutMenuOption and appends it in one step.
        /// </summary>
        public static void Add(this List<PageFlyoutMenuOption> collection, 
                               PackIconForkAwesomeKind buttonIcon, 
                               string buttonText,
                               PageFlyoutAction action) 
            => collection.Add(new PageFlyoutMenuOption(buttonIcon, buttonText, action));

        /// <summary>
        /// Accepts the action first and the icon last, then forwards to the same constructor, so
        /// both argument orders give the same result.
        /// </summary>
        public static void Add(this List<PageFlyoutMenuOption> collection,
                               PageFlyoutAction action,
                               string buttonText,
                               PackIconForkAwesomeKind buttonIcon) 
            => collection.Add(new PageFlyoutMenuOption(buttonIcon, buttonText, action));
    }
}
