/*
 * Applies zoom and pan to a single content element by attaching one translate-then-scale transform
 * group to it and changing that group's values instead of replacing it. Scale and both offsets are
 * two-way dependency properties whose change callback, like a change of the control's size, runs
 * UpdateTransform. UpdateTransform also writes the visible content extent back into the two
 * viewport properties. Those properties have no callback, so writing them does not call
 * UpdateTransform again.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Shows its content scaled by <see cref="ContentScale"/> and moved by -<see cref="ContentOffsetX"/>/-<see cref="ContentOffsetY"/>
    /// (content units); <see cref="ContentViewportWidth"/>/<see cref="ContentViewportHeight"/> give the visible part in content units.
    /// The owner changes scale and offsets from its mouse handlers.
    /// </summary>
    public class ZoomAndPanControl : ContentControl
    {
        public static readonly DependencyProperty ContentScaleProperty = DependencyProperty.Register(nameof(ContentScale), typeof(double), typeof(ZoomAndPanControl),
            new FrameworkPropertyMetadata(1d, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnTransformChanged));
        public static readonly DependencyProperty ContentOffsetXProperty = DependencyProperty.Register(nameof(ContentOffsetX), typeof(double), typeof(ZoomAndPanControl),
            new FrameworkPropertyMetadata(0d, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnTransformChanged));
        public static readonly DependencyProperty ContentOffsetYProperty = DependencyProperty.Register(nameof(ContentOffsetY), typeof(double), typeof(ZoomAndPanControl),
            new FrameworkPropertyMetadata(0d, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnTransformChanged));
        /// <summary>
        /// The viewport size stays NaN until the first UpdateTransform, which runs after a size
        /// change or a change of scale or offset.
        /// </summary>
        public static readonly DependencyProperty ContentViewportWidthProperty = DependencyProperty.Register(nameof(ContentViewportWidth), typeof(double), typeof(ZoomAndPanControl),
            new FrameworkPropertyMetadata(double.NaN, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public static readonly DependencyProperty ContentViewportHeightProperty = DependencyProperty.Register(nameof(ContentViewportHeight), typeof(double), typeof(ZoomAndPanControl),
            new FrameworkPropertyMetadata(double.NaN, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        /// <summary>
        /// These two instances are shared by whatever content is set, so UpdateTransform only has
        /// to change their values to move the current content.
        /// </summary>
        private readonly ScaleTransform _Scale = new();
        private readonly TranslateTransform _Translate = new();

        public ZoomAndPanControl()
        {
            // Clipping keeps zoomed-in content from drawing outside the control, and a transparent
            // rather than null background lets the empty area receive mouse hits for the owner's
            // pan and zoom handlers.
            ClipToBounds = true;
            Background = Brushes.Transparent;
            // A new control size changes how many content units fit on screen, so the viewport
            // values are recomputed.
            SizeChanged += (_, _) => UpdateTransform();
        }

        public double ContentScale { get => (double)GetValue(ContentScaleProperty); set => SetValue(ContentScaleProperty, value); }
        public double ContentOffsetX { get => (double)GetValue(ContentOffsetXProperty); set => SetValue(ContentOffsetXProperty, value); }
        public double ContentOffsetY { get => (double)GetValue(ContentOffsetYProperty); set => SetValue(ContentOffsetYProperty, value); }
        public double ContentViewportWidth { get => (double)GetValue(ContentViewportWidthProperty); set => SetValue(ContentViewportWidthProperty, value); }
        public double ContentViewportHeight { get => (double)GetValue(ContentViewportHeightProperty); set => SetValue(ContentViewportHeightProperty, value); }

        protected override void OnContentChanged(object oldContent, object newContent)
        {
            base.OnContentChanged(oldContent, newContent);
            // Translate comes before scale, so a content point appears at (point - offset) *
            // scale; for example, offset X 100, scale 2 and content X 150 put it at screen X 100.
            // Content that is not a UIElement gets no transform.
            if (newContent is UIElement element)
                element.RenderTransform = new TransformGroup { Children = { _Translate, _Scale } };
        }

        private static void OnTransformChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) => ((ZoomAndPanControl)d).UpdateTransform();

        private void UpdateTransform()
        {
            // A scale of zero or below is treated as 1 here only; the property keeps its value.
            // This also avoids dividing by zero below.
            double scale = ContentScale <= 0 ? 1 : ContentScale;
            _Scale.ScaleX = _Scale.ScaleY = scale;
            _Translate.X = -ContentOffsetX;
            _Translate.Y = -ContentOffsetY;
            // Converts the control's pixel size to content units; for example, an 800 pixel wide
            // control at scale 2 shows 400 content units.
            ContentViewportWidth = ActualWidth / scale;
            ContentViewportHeight = ActualHeight / scale;
        }
    }
}
