/*
 * Code-behind for the behaviour settings page, which loads its markup and reads its
 * WorkspaceSettingsViewModel from a DataContext set outside this class.
 */
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.Views.Settings
{
    /// <summary>
    /// Interaction logic for BehaviourSettings.xaml
    /// </summary>
    public partial class BehaviourSettings : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Direct cast: throws InvalidCastException if DataContext holds another type, and yields
        /// null when DataContext is null.
        /// </summary>
        public WorkspaceSettingsViewModel ViewModel => (WorkspaceSettingsViewModel)DataContext;
        public BehaviourSettings()
        {
            InitializeComponent();
        }

        #region [Event-Receiver]

        private void Control_Loaded(object sender, RoutedEventArgs e)
        {
        }


        #endregion [Event-Receiver]
    }
}
