/*
 * Code-behind for a view of active pages, with tab header mouse-down handlers and page action
 * buttons for properties, export, clear and close. None of the handlers contains statements, so
 * the events wired to them in XAML cause no behavior from this class.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.MacroEditorV2.Views
{
    /// <summary>
    /// Interaction logic for OldActivePagesView.xaml
    /// </summary>
    public partial class OldActivePagesView : System.Windows.Controls.UserControl
    {
        public OldActivePagesView()
        {
            InitializeComponent();
        }

        #region [Methods]
        #region [private]

        #region [MouseDown]

        /// <summary>
        /// Both mouse-down handlers receive MouseButtonEventArgs; the XAML decides which event
        /// routes to each.
        /// </summary>
        private void TabHeaderItem_MouseDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            
        }

        private void TabHeaderItem_LeftMouseButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
           
        }

        #endregion [MouseDown]

        #region [Click]

        /// <summary>
        /// Page action handlers; none of them reads the sender or the event args.
        /// </summary>
        private void OpenPagePropertiesFlyout_Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
           
        }

        private void ExportPage_Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            
        }

        private void ClearPage_Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            
        }

        private void CloseActivePage_Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
        }

        #endregion [Click]

        #endregion [private]
        #endregion [Methods]
    }
}
