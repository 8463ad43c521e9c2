/*
 * Describes one button of the annotation flyout menu: its icon, its caption and the
 * AnnotationFlyoutAction it triggers, all fixed at construction. The extension class lets a list
 * of these options be filled with collection-initializer entries made of plain values.
 */
using MahApps.Metro.IconPacks;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Models.Flyouts
{
    public class AnnotationFlyoutMenuOption
    {
        public AnnotationFlyoutMenuOption(PackIconForkAwesomeKind buttonIcon, string buttonText, AnnotationFlyoutAction action)
        {
            this.ButtonIcon = buttonIcon;
            this.ButtonText = buttonText;
            this.FlyoutAction = action;
        }

        public PackIconForkAwesomeKind ButtonIcon { get; }

        public string ButtonText { get; }

        public AnnotationFlyoutAction FlyoutAction { get; }
    }

    public static class AnnotationFlyoutMenuOptionExtensions
    {
        /// <summary>
        /// Lets a collection initializer write { icon, text, action } for each entry, because the
        /// list's own Add accepts only a finished option object.
        /// </summary>
        public static void Add(this List<AnnotationFlyoutMenuOption> collection,
                               PackIconForkAwesomeKind buttonIcon,
                               string buttonText,
                               AnnotationFlyoutAction action) 
            => collection.Add(new AnnotationFlyoutMenuOption(buttonIcon, buttonText, action));

        /// <summary>
        /// Same as the method above with the argument order reversed, so { action, text, icon }
        /// also compiles. Both orders build an identical option.
        /// </summary>
        public static void Add(this List<AnnotationFlyoutMenuOption> collection,
                               AnnotationFlyoutAction action, 
                               string buttonText,
                               PackIconForkAwesomeKind buttonIcon) 
            => collection.Add(new AnnotationFlyoutMenuOption(buttonIcon, buttonText, action));
    }
}
