/*
 * Code-behind for the editor settings flyout; its only work is loading the markup in the
 * constructor, which leaves all behavior to the XAML.
 */
using PelroVan.WPF.MacroEditorV2.ViewModels;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.Views.Flyouts
{
    /// <summary>
    /// Interaction logic for EditorSettingsFlyoutView.xaml
    /// </summary>
    public partial class EditorSettingsFlyoutView : System.Windows.Controls.UserControl
    {
        public EditorSettingsFlyoutView()
        {
            InitializeComponent();
        }
    }
}
