/*
 * Chooses the template for the workspace settings panel from the view model's CurrentSetting value
 * rather than from the item's type. Every case that cannot be matched returns one shared empty
 * template instead of null.
 */
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.DataTemplateSelectors
{
    public class WorkspaceSettingSelector : DataTemplateSelector
    {
        /// <summary>
        /// A single static instance shared by all selectors. It is returned for wrong items, for
        /// unset template properties and for unknown settings.
        /// </summary>
        private static readonly DataTemplate _EmptyTemplate = new DataTemplate();

        public DataTemplate OverviewTemplate { get; set; }

        public DataTemplate DimensionDataTemplate { get; set; }

        public DataTemplate BehaviourDataTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            if (item is not WorkspaceSettingsViewModel viewModel) 
                return _EmptyTemplate;

            WorkspaceSetting currentSetting = viewModel.CurrentSetting;
            
            // The Display setting maps to DimensionDataTemplate, whose name does not match the
            // setting's name.
            return currentSetting switch
            {
                WorkspaceSetting.Overview => (OverviewTemplate ?? _EmptyTemplate),
                WorkspaceSetting.Display => (DimensionDataTemplate ?? _EmptyTemplate),
                WorkspaceSetting.Behaviour => (BehaviourDataTemplate ?? _EmptyTemplate),
                _ => _EmptyTemplate,
            };
        }
    }
}
