using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.Views
{
    /// <summary>
    /// Interaction logic for PreviewLayerView.xaml
    /// </summary>
    public partial class PreviewLayerView : UserControl
    {
        /// <summary>
        /// Holds no logic. The preview content comes from the XAML and its bindings.
        /// </summary>
        public PreviewLayerView()
        {
            InitializeComponent();
        }
    }
}
