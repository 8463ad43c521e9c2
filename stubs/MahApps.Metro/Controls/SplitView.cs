// Stand-in for the MahApps.Metro package: only the members SiMon uses.
// SplitView (010 simondiagramm2: legend pane) shows its Content; Pane is kept for a template to place.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

namespace MahApps.Metro.Controls
{
    public enum SplitViewDisplayMode
    {
        Inline,
        CompactInline
    }

    public enum SplitViewPanePlacement
    {
        Left,
        Right
    }

    public sealed class SplitViewPaneClosingEventArgs : EventArgs
    {
        public bool Cancel { get; set; }
    }

    /// <summary>
    /// Only Content is shown here. With no template, Pane, PaneBackground, OpenPaneLength,
    /// DisplayMode and PanePlacement are stored but draw nothing, where the library lays the pane
    /// out beside the content.
    /// </summary>
    [ContentProperty(nameof(Content))]
    public class SplitView : ContentControl
    {
        public static readonly DependencyProperty DisplayModeProperty =
            DependencyProperty.Register(nameof(DisplayMode), typeof(SplitViewDisplayMode), typeof(SplitView), new PropertyMetadata(SplitViewDisplayMode.Inline));

        public static readonly DependencyProperty PanePlacementProperty =
            DependencyProperty.Register(nameof(PanePlacement), typeof(SplitViewPanePlacement), typeof(SplitView), new PropertyMetadata(SplitViewPanePlacement.Left));

        public static readonly DependencyProperty IsPaneOpenProperty =
            DependencyProperty.Register(nameof(IsPaneOpen), typeof(bool), typeof(SplitView), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnIsPaneOpenChanged));

        public static readonly DependencyProperty OpenPaneLengthProperty =
            DependencyProperty.Register(nameof(OpenPaneLength), typeof(double), typeof(SplitView), new PropertyMetadata(320d));

        public static readonly DependencyProperty PaneBackgroundProperty =
            DependencyProperty.Register(nameof(PaneBackground), typeof(Brush), typeof(SplitView), new PropertyMetadata(null));

        public static readonly DependencyProperty PaneProperty =
            DependencyProperty.Register(nameof(Pane), typeof(UIElement), typeof(SplitView), new PropertyMetadata(null));

        /// <summary>Raised when IsPaneOpen turns False; setting Cancel keeps the pane open.</summary>
        public event EventHandler<SplitViewPaneClosingEventArgs> PaneClosing;

        public SplitViewDisplayMode DisplayMode
        {
            get => (SplitViewDisplayMode)GetValue(DisplayModeProperty);
            set => SetValue(DisplayModeProperty, value);
        }

        public SplitViewPanePlacement PanePlacement
        {
            get => (SplitViewPanePlacement)GetValue(PanePlacementProperty);
            set => SetValue(PanePlacementProperty, value);
        }

        public bool IsPaneOpen
        {
            get => (bool)GetValue(IsPaneOpenProperty);
            set => SetValue(IsPaneOpenProperty, value);
        }

        public double OpenPaneLength
        {
            get => (double)GetValue(OpenPaneLengthProperty);
            set => SetValue(OpenPaneLengthProperty, value);
        }

        public Brush PaneBackground
        {
            get => (Brush)GetValue(PaneBackgroundProperty);
            set => SetValue(PaneBackgroundProperty, value);
        }

        public UIElement Pane
        {
            get => (UIElement)GetValue(PaneProperty);
            set => SetValue(PaneProperty, value);
        }

        private static void OnIsPaneOpenChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue) return;
            var view = (SplitView)d;
            var args = new SplitViewPaneClosingEventArgs();
            view.PaneClosing?.Invoke(view, args);
            if (args.Cancel) view.SetCurrentValue(IsPaneOpenProperty, true);
        }
    }
}
