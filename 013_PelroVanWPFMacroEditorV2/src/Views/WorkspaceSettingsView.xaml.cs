/*
 * Settings host view that receives its WorkspaceSettingsViewModel through the constructor and
 * flips the view model's IsActive with the control's Loaded and Unloaded events, so the view model
 * is active only while the view is attached.
 */
using PelroVan.WPF.MacroEditorV2.ViewModels;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.Views
{
    /// <summary>
    /// Interaction logic for WorkspaceSettingsView.xaml
    /// </summary>
    public partial class WorkspaceSettingsView : System.Windows.Controls.UserControl
    {
        public WorkspaceSettingsViewModel ViewModel => (WorkspaceSettingsViewModel)DataContext;

        #region [CTor's]

        public WorkspaceSettingsView(WorkspaceSettingsViewModel vm)
        {
            InitializeComponent();

            DataContext = vm;
        }

        #endregion [CTor's]

        #region [Event-Receiver]

        private void Control_Loaded(object sender, RoutedEventArgs e)
        {
            // Loaded can fire again after Unloaded when the control is re-added, so IsActive
            // follows each attach and detach.
            this.ViewModel.IsActive = true;
        }

        private void Control_Unloaded(object sender, RoutedEventArgs e)
        {
            this.ViewModel.IsActive = false;
        }

        #endregion [Event-Receiver]
    }
}
