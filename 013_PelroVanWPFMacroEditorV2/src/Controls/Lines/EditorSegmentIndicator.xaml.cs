/*
 * Small draggable marker for a line segment that turns drag gestures and a remove click into
 * SegmentMovement and RemoveRequest events. A drag yields a Started event, then one Movement event
 * per drag delta carrying the horizontal and vertical change as a Vector, then a Finished event.
 * The owner sets position and size through dependency properties, and snapping points are kept in
 * a list it fills.
 */
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.Models;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;		
using ToggleButton = System.Windows.Controls.Primitives.ToggleButton;

namespace PelroVan.WPF.MacroEditorV2.Controls.Lines
{
    /// <summary>
    /// Interaktionslogik für EditorLineSegmentIndicator.xaml
    /// </summary>
    public partial class EditorSegmentIndicator : UserControl
    {
        #region Constants and statics

        /// <summary>
        /// Also the default for SizeProperty; it must stay declared before that field, because
        /// static initializers run in textual order and SizeProperty would otherwise read 0.
        /// </summary>
        public static double DefaultSize { get; private set; } = 12.0;

        /// <summary>
        /// Shifts a coordinate back by half the default size so the marker's center lands on it:
        /// 100 gives 94 with the default of 12. The shift comes from DefaultSize, not from an
        /// instance's Size.
        /// </summary>
        public static double CenterOffsetFunction(double value) => value - (DefaultSize / 2.0);

        #endregion

        #region Dependency properties

        public static readonly DependencyProperty LocalPointProperty =
            DependencyProperty.Register(
                nameof(LocalPoint), typeof(DisplayPoint), typeof(EditorSegmentIndicator),
                new PropertyMetadata(null, LocalPointPropertyChanged));

        public static readonly DependencyProperty SizeProperty =
            DependencyProperty.Register(
                nameof(Size),
                typeof(double),
                typeof(EditorSegmentIndicator),
                new PropertyMetadata(DefaultSize, SizePropertyChanged));

        public DisplayPoint? LocalPoint
        {
            get => (DisplayPoint?)GetValue(LocalPointProperty);
            set => SetValue(LocalPointProperty, value);
        }

        private static void LocalPointPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
        }

        public double Size
        {
            get => (double)GetValue(SizeProperty);
            set => SetValue(SizeProperty, value);
        }

        private static void SizePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
        }

        #endregion

        #region Snapping logic related things

        /// <summary>
        /// The list is created empty and has no setter, so owners fill or clear this same instance.
        /// </summary>
        public List<Point> SnappingPoints { get; } = [];

        #endregion

        #region Constructor

        public EditorSegmentIndicator()
        {
            InitializeComponent();
        }

        #endregion

        #region Events

        public event EventHandler<SegmentMovementEventArgs>? SegmentMovement;
        public event EventHandler? RemoveRequest;

        #endregion

        #region Event handling

        private void Indicator_DragCompleted(object sender, System.Windows.Controls.Primitives.DragCompletedEventArgs e)
        {
            RaiseSegmentMovement(SegmentMovementType.Finished);
        }

        private void Indicator_DragDelta(object sender, System.Windows.Controls.Primitives.DragDeltaEventArgs e)
        {
            // The drag's horizontal and vertical change are packed into one vector, so listeners
            // get a single movement value per delta.
            Vector movementVector = new(e.HorizontalChange, e.VerticalChange);
            RaiseSegmentMovement(SegmentMovementType.Movement, movementVector);
        }

        private void Indicator_DragStarted(object sender, System.Windows.Controls.Primitives.DragStartedEventArgs e)
        {
            RaiseSegmentMovement(SegmentMovementType.Started);
        }

        private void RemoveIndicator_Click(object sender, RoutedEventArgs e)
        {
            RaiseSegmentRemoveRequest();
        }

        /// <summary>
        /// Started and Finished use this overload without a vector; only Movement events carry one.
        /// </summary>
        private void RaiseSegmentMovement(SegmentMovementType movementType)
        {
            SegmentMovement?.Invoke(this, new SegmentMovementEventArgs(movementType));
        }
        private void RaiseSegmentMovement(SegmentMovementType movementType, Vector movementVector)
        {
            SegmentMovement?.Invoke(this, new SegmentMovementEventArgs(movementType, movementVector));
        }

        private void RaiseSegmentRemoveRequest()
        {
            // No payload is needed because the sender identifies which indicator asked to be
            // removed.
            RemoveRequest?.Invoke(this, EventArgs.Empty);
        }

        #endregion
    }
}
