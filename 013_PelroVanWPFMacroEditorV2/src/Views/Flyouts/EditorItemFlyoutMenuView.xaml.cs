/*
 * Code-behind for the editor item flyout menu; the constructor loads the markup and the class
 * holds no further behavior.
 */
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.Views.Flyouts
{
    /// <summary>
    /// Interaction logic for EditorItemFlyoutMenuView.xaml
    /// </summary>
    public partial class EditorItemFlyoutMenuView : System.Windows.Controls.UserControl
    {
        public EditorItemFlyoutMenuView()
        {
            InitializeComponent();
        }
    }
}
