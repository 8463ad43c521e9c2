/*
 * Code-behind for the annotations flyout that only loads its markup through InitializeComponent
 * and adds no logic of its own.
 */
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.Views.Flyouts
{
    /// <summary>
    /// Interaction logic for AnnotationsFlyoutView.xaml
    /// </summary>
    public partial class AnnotationsFlyoutView : System.Windows.Controls.UserControl
    {
        public AnnotationsFlyoutView()
        {
            InitializeComponent();
        }
    }
}
