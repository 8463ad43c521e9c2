/*
 * Code-behind for the settings overview page; it loads its markup, and its Loaded handler has no
 * statements, so loading triggers nothing in this class.
 */
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.Views.Settings
{
    /// <summary>
    /// Interaction logic for Overview.xaml
    /// </summary>
    public partial class Overview : System.Windows.Controls.UserControl
    {
        public Overview()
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
