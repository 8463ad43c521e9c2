/*
 * Main menu bar of the macro editor that turns button clicks into messages on whatever IMessenger
 * is assigned to ControlMessenger. Five buttons share OpenNavigationFlyout, each passing its own
 * EditorItemFlyoutMenuType, while the activity log button sends an OpenActivityLogMessage instead.
 * ControlMessenger, IsSideMenuOpen and HasFullAccess are dependency properties so the host can
 * bind them, and their change callbacks only type-check the new value. ControlMessenger starts as
 * null, so it has to be set before any button is clicked.
 */
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.Views
{
    /// <summary>
    /// Interaction logic for MacroEditorMainMenuView.xaml
    /// </summary>
    public partial class MacroEditorMainMenuView : System.Windows.Controls.UserControl
    {
        public MacroEditorMainMenuView()
        {
            InitializeComponent();
        }

        #region [Methods]
        #region [private]

        /// <summary>
        /// Shared path for every flyout button: it wraps the chosen flyout type in an
        /// OpenEditorItemFlyoutMessage with the second argument fixed to true and sends it on
        /// ControlMessenger, so only recipients registered on that same messenger react.
        /// </summary>
        private void OpenNavigationFlyout(EditorItemFlyoutMenuType choice)
        {
            ControlMessenger.Send(new OpenEditorItemFlyoutMessage(choice, true));
        }

        #endregion [private]
        #endregion [Methods]

        #region [MenuItems]

        #region [Click]

        /// <summary>
        /// The macro window button requests the Functions flyout type, not a type matching its own
        /// name.
        /// </summary>
        private void OpenMacroWindow_Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            OpenNavigationFlyout(EditorItemFlyoutMenuType.Functions);
        }

        private void OpenAnnotationWindow_Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            OpenNavigationFlyout(EditorItemFlyoutMenuType.Annotations);
        }

        private void OpenPagesWindow_Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            OpenNavigationFlyout(EditorItemFlyoutMenuType.Pages);
        }

        private void OpenUnlistedPagesWindow_Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            OpenNavigationFlyout(EditorItemFlyoutMenuType.UnlistedPages);
        }

        /// <summary>
        /// This button requests the Variables flyout type.
        /// </summary>
        private void OpenDataKonfigWindow_Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            OpenNavigationFlyout(EditorItemFlyoutMenuType.Variables);
        }

        /// <summary>
        /// Bypasses OpenNavigationFlyout: the activity log has its own message type, sent with
        /// false rather than the true flag the flyout messages carry.
        /// </summary>
        private void OpenActivityLogWindow_Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            ControlMessenger.Send(new OpenActivityLogMessage(false));
        }

        #endregion [Click]

        #endregion [MenuItems]

        #region [DependencyProperties]

        // IsSideMenuOpen
        public bool IsSideMenuOpen
        {
            // Typed wrapper only; WPF bindings and styles set IsSideMenuOpenProperty directly and
            // do not pass through this accessor.
            get { return (bool)GetValue(IsSideMenuOpenProperty); }
            set { SetValue(IsSideMenuOpenProperty, value); }
        }
        /// <summary>
        /// Registered with a default of false and a change callback, so the host can drive the
        /// value by binding.
        /// </summary>
        public static readonly DependencyProperty IsSideMenuOpenProperty = DependencyProperty.Register
            (
                "IsSideMenuOpen",
            typeof(bool),
            typeof(MacroEditorMainMenuView),
            new PropertyMetadata(false, new PropertyChangedCallback(IsSideMenuOpenPropertyChanged))
            );
        private static void IsSideMenuOpenPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is MacroEditorMainMenuView control &&
                e.NewValue is bool isSideMenuOpen)
            {
            }
        }

        // HasFullAccess
        public bool HasFullAccess
        {
            get { return (bool)GetValue(HasFullAccessProperty); }
            set { SetValue(HasFullAccessProperty, value); }
        }
        public static readonly DependencyProperty HasFullAccessProperty = DependencyProperty.Register
            (
                "HasFullAccess",
            typeof(bool),
            typeof(MacroEditorMainMenuView),
            new PropertyMetadata(false, new PropertyChangedCallback(HasFullAccessPropertyChanged))
            );
        private static void HasFullAccessPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is MacroEditorMainMenuView control &&
                e.NewValue is bool hasFullAccess)
            {
            }
        }


        // ControlMessenger
        public IMessenger ControlMessenger
        {
            // Messenger that both click paths send on; the view never creates one itself, so it
            // comes only from the host.
            get { return (IMessenger)GetValue(ControlMessengerProperty); }
            set { SetValue(ControlMessengerProperty, value); }
        }
        /// <summary>
        /// Default is null, so a messenger must be assigned or bound before the first click,
        /// because every handler calls Send on this value.
        /// </summary>
        public static readonly DependencyProperty ControlMessengerProperty = DependencyProperty.Register
            (
                "ControlMessenger",
            typeof(IMessenger),
            typeof(MacroEditorMainMenuView),
            new PropertyMetadata(null, new PropertyChangedCallback(ControlMessengerPropertyChanged))
            );
        private static void ControlMessengerPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is MacroEditorMainMenuView control &&
                e.NewValue is IMessenger messenger)
            {
            }
        }

        #endregion [DependencyProperties]

    }
}
