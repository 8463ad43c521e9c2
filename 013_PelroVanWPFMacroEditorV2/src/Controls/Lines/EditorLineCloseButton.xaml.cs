/*
 * Wraps a button as an editor item and re-raises the button's click as this control's own Click
 * event.
 */
using System.Windows;
using System.Windows.Controls;
using PelroVan.WPF.MacroEditorV2.Controls.Base;

namespace PelroVan.WPF.MacroEditorV2.Controls.Lines
{
    /// <summary>
    /// Interaktionslogik für EditorLineCloseButton.xaml
    /// </summary>
    public partial class EditorLineCloseButton : EditorItemBase
    {
        #region Constructor

        public EditorLineCloseButton()
        {
            InitializeComponent();
        }

        #endregion

        #region Event callers

        public event RoutedEventHandler? Click;
        private void Button_Clicked(object sender, RoutedEventArgs e)
        {
            // The inner button, not this control, is passed on as sender, together with the
            // original event arguments.
            Click?.Invoke(sender, e);
        }

        #endregion
    }
}
