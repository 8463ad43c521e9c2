/*
 * Code-behind for the search flyout that only loads its XAML-defined content.
 */
using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.Views.Flyouts
{
    public partial class SearchFlyoutView : UserControl
    {
        public SearchFlyoutView()
        {
            InitializeComponent();
        }
    }
}
