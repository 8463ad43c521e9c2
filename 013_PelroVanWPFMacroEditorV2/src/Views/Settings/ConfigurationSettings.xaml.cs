/*
 * Code-behind for the configuration settings page; the constructor loads the markup and the class
 * adds nothing else.
 */
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.Views.Settings
{
    /// <summary>
    /// Interaction logic for ConfigurationSettings.xaml
    /// </summary>
    public partial class ConfigurationSettings : System.Windows.Controls.UserControl
    {
        public ConfigurationSettings()
        {
            InitializeComponent();
        }
    }
}
