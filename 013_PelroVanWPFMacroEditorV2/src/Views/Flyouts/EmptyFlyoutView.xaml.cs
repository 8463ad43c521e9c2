/*
 * Code-behind for the empty flyout view, which does nothing beyond loading its markup in the
 * constructor.
 */
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.Views.Flyouts
{
    /// <summary>
    /// Interaction logic for EmptyFlyoutView.xaml
    /// </summary>
    public partial class EmptyFlyoutView : System.Windows.Controls.UserControl
    {
        public EmptyFlyoutView()
        {
            InitializeComponent();
        }
    }
}
