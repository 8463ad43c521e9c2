/*
 * Menu control for a line that exposes three bindable flags. It turns its button clicks into
 * Toggle, Close and SmartLinePreferenceChanged events for the owner to handle. Only the smart and
 * straight line buttons change state here, by writing UseSmartLines before raising the preference
 * event with the new value.
 */
using System.Windows;
using System.Windows.Controls;
using PelroVan.WPF.MacroEditorV2.Controls.Base;

namespace PelroVan.WPF.MacroEditorV2.Controls.Lines
{
    /// <summary>
    /// Interaktionslogik für EditorLineMenu.xaml
    /// </summary>
    public partial class EditorLineMenu : EditorItemBase
    {
        #region Dependency properties

        public static readonly DependencyProperty CanToggleActivityProperty =
            DependencyProperty.Register(
                nameof(CanToggleActivity), typeof(bool), typeof(EditorLineMenu),
                new PropertyMetadata(false, CanToggleActivityPropertyChanged));

        public static readonly DependencyProperty IsActiveProperty =
           DependencyProperty.Register(
               nameof(IsActive), typeof(bool), typeof(EditorLineMenu),
               new PropertyMetadata(false, IsActivePropertyChanged));

        /// <summary>
        /// UseSmartLines defaults to true, while CanToggleActivity and IsActive default to false.
        /// </summary>
        public static readonly DependencyProperty UseSmartLinesProperty =
            DependencyProperty.Register(
                nameof(UseSmartLines), typeof(bool), typeof(EditorLineMenu),
                new PropertyMetadata(true, UseSmartLinesPropertyChanged)
            );

        /// <summary>
        /// These wrappers only call GetValue and SetValue; bindings and styles set the dependency
        /// property directly and bypass them, as usual in WPF.
        /// </summary>
        public bool CanToggleActivity
        {
            get => (bool)GetValue(CanToggleActivityProperty);
            set => SetValue(CanToggleActivityProperty, value);
        }

        private static void CanToggleActivityPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
        }

        public bool IsActive
        {
            get => (bool)GetValue(IsActiveProperty);
            set => SetValue(IsActiveProperty, value);
        }

        private static void IsActivePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
        }


        public bool UseSmartLines
        {
            get => (bool)GetValue(UseSmartLinesProperty);
            set => SetValue(UseSmartLinesProperty, value);
        }

        private static void UseSmartLinesPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
        }

        #endregion

        #region Events

        public event RoutedEventHandler? Toggle;
        public event RoutedEventHandler? Close;
        public event EventHandler<bool>? SmartLinePreferenceChanged;

        #endregion

        #region Constructor

        public EditorLineMenu()
        {
            InitializeComponent();
        }

        #endregion

        #region Event handling

        private void SetSmartLineButton_Click(object sender, RoutedEventArgs e)
        {
            // The property is written before the event so that handlers reading UseSmartLines see
            // the new value; the event fires on every click, even when the value was already true.
            UseSmartLines = true;
            SmartLinePreferenceChanged?.Invoke(this, UseSmartLines);
        }

        private void SetStaightLineButton_Click(object sender, RoutedEventArgs e)
        {
            // Same order as the smart line button but with false; clicking twice raises the event
            // twice, both times with false.
            UseSmartLines = false;
            SmartLinePreferenceChanged?.Invoke(this, UseSmartLines);
        }

        private void ToggleActivityButton_Click(object sender, RoutedEventArgs e)
        {
            // Toggle and Close pass this menu as sender, not the clicked button, and forward the
            // original arguments.
            Toggle?.Invoke(this, e);
        }

        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            Close?.Invoke(this, e);
        }

        #endregion
    }
}
