/*
 * Shows a resizable text note on the editor workspace, with its text, size, font and colours held
 * in observable properties. Fields marked ObservableProperty get generated properties that raise
 * PropertyChanged. The constructor listens to its own PropertyChanged and forwards ContainerText
 * changes as TextChanged. Dragging the resizer thumb changes ContainerWidth and ContainerHeight
 * live down to a lower limit, and DimensionsChanged reports the size only when the drag ends.
 * SetStatus, mouse enter and leave, and the two idle-brush dependency properties all write the
 * same three inner brushes, and ResetStatus reapplies the current status.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Models;
using System;
using System.ComponentModel;
using SiMon_Classes;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;

namespace PelroVan.WPF.MacroEditorV2.Controls.Workspace
{
    public partial class TextAnnotationItem : EditorWorkspaceItem, IAnnotationItem, IDataItem<AnnotationItemData>
    {
        /// <summary>
        /// Alpha 50 of 255 gives a mostly transparent dark grey, and the darker variant uses alpha
        /// 100; the brushes are static, so all instances share them.
        /// </summary>
        internal static readonly Color _LightGreyColor = Color.FromArgb(50, 20, 20, 20);
        internal static readonly Color _DarkerGreyColor = Color.FromArgb(100, 35, 35, 35);

        internal static readonly SolidColorBrush _LightGreyBrush = new SolidColorBrush(_LightGreyColor);
        internal static readonly SolidColorBrush _DarkerGreyBrush = new SolidColorBrush(_DarkerGreyColor);

        private const double _MinHeight = 60;
        private const double _MinWidth = 120;
        /// <summary>
        /// When true, both resizer thumb handlers return at once, so dragging can't change the
        /// size.
        /// </summary>
        private readonly bool _IsReadOnly;

        public TextAnnotationItem(bool isReadOnly = false)
        {
            InitializeComponent();
            IdleBackgroundBrush = Brushes.Transparent;
            // Listening to its own PropertyChanged is how any change to the generated
            // ContainerText property reaches TextChanged.
            PropertyChanged += SimpleTextItem_PropertyChanged;
            _IsReadOnly = isReadOnly;
        }

        public event EventHandler<(double width, double height)> DimensionsChanged;
        public event EventHandler<string> TextChanged;

        [ObservableProperty] private SolidColorBrush _CurrentInnerBorderBrush = Brushes.Black;

        [ObservableProperty] private SolidColorBrush _CurrentInnerBackgroundBrush = _LightGreyBrush;

        [ObservableProperty] private SolidColorBrush _CurrentInnerForegroundBrush = Brushes.Black;

        [ObservableProperty] private bool _IsMouseCurrentlyOverControl;

        [ObservableProperty] private bool _TextBoxHasFocus;

        [ObservableProperty] private double _AnnotationFontSize = 12;

        [ObservableProperty] private string _ContainerText = "";

        [ObservableProperty] private double _ContainerHeight = _MinHeight;

        [ObservableProperty] private double _ContainerWidth = _MinWidth;

        [ObservableProperty] private FontWeight _AnnotationFontWeight = FontWeights.Normal;

        [ObservableProperty] private AnnotationItemData _Data;

        public override EditorWorkspaceItem CreateNewInstance(bool fromPreviewLayer = true)
        {
            // The copy keeps the read-only flag and the same ControlMessenger; size, text and
            // brushes are copied separately by CopySettings.
            var newInstance = new TextAnnotationItem(_IsReadOnly) { ControlMessenger = ControlMessenger };
            return newInstance;
        }

        public override void CopySettings(EditorWorkspaceItem itemToCopyFrom)
        {
            // For any item that isn't a TextAnnotationItem the call does nothing. Setting the idle
            // text brushes fires their change callbacks, which call ResetStatus, and setting
            // ContainerText raises TextChanged when the text differs.
            if (itemToCopyFrom is not TextAnnotationItem newData) return;

            ContainerWidth = newData.ContainerWidth;
            ContainerHeight = newData.ContainerHeight;
            AnnotationFontSize = newData.AnnotationFontSize;
            AnnotationFontWeight = newData.AnnotationFontWeight;
            IdleBackgroundBrush = newData.IdleBackgroundBrush;
            IdleTextBackgroundBrush = newData.IdleTextBackgroundBrush;
            IdleTextForegroundBrush = newData.IdleTextForegroundBrush;
            ContainerText = newData.ContainerText;
        }

        private void SimpleTextItem_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(ContainerText):
                    RaiseTextChanged(ContainerText);
                    break;

            }
        }

        #region IDataItem 
        /// <summary>
        /// Hands the typed Data to IDataItem as a DataItemBase; it stays null until Data is set.
        /// </summary>
        public DataItemBase BaseData => Data;
        #endregion

        public override void SetStatus(EditorItemStatus status)
        {
            base.SetStatus(status);
            // Only the three inner brushes are set here, and any status other than Idle, Hovered
            // or Selected leaves them as they were. Idle takes its colours from the idle
            // dependency properties, and Hovered uses the base HoverBackgroundBrush as its border.
            switch (status)
            {
                case EditorItemStatus.Idle:
                    CurrentInnerBorderBrush = Brushes.Transparent;
                    CurrentInnerForegroundBrush = IdleTextForegroundBrush;
                    CurrentInnerBackgroundBrush = IdleTextBackgroundBrush;
                    break;
                case EditorItemStatus.Hovered:
                    CurrentInnerBorderBrush = HoverBackgroundBrush;
                    CurrentInnerForegroundBrush = Brushes.White;
                    CurrentInnerBackgroundBrush = _DarkerGreyBrush;
                    break;
                case EditorItemStatus.Selected:
                    CurrentInnerBorderBrush = Brushes.Transparent;
                    CurrentInnerForegroundBrush = Brushes.White;
                    CurrentInnerBackgroundBrush = Brushes.Transparent;
                    break;
            }

        }

        private void ResetStatus()
        {
            // Reapplies the brushes for the status already held, so the shown colours match that
            // status again after a hover ends or an idle brush changes.
            SetStatus(CurrentStatus);
        }


        private void ResizerThumb_DragCompleted(object sender, DragCompletedEventArgs e)
        {
            if (_IsReadOnly)
                return;


            // DragDelta has already applied every change, so these are the final dimensions.
            var height = ContainerHeight;
            var width = ContainerWidth;
            RaiseDimensionsChanged(width, height);
        }



        private void ResizerThumb_DragDelta(object sender, DragDeltaEventArgs e)
        {
            if (_IsReadOnly)
                return;

            var height = ContainerHeight;
            var width = ContainerWidth;

            var dchange = e.HorizontalChange;
            var vchange = e.VerticalChange;

            var newHeight = height + vchange;
            var newWidth = width + dchange;

            // Each delta is added to the current size and then clamped separately for each axis.
            // For example, height 80 with a vertical change of -30 gives 50, which is below 60, so
            // ContainerHeight becomes 60.
            if (height + vchange < _MinHeight) newHeight = _MinHeight;
            if (width + dchange < _MinWidth) newWidth = _MinWidth;

            ContainerHeight = newHeight;
            ContainerWidth = newWidth;


        }

        private void RaiseDimensionsChanged(double width, double height)
        {
            DimensionsChanged?.Invoke(this, (width, height));
        }

        private void RaiseTextChanged(string text)
        {
            TextChanged?.Invoke(this, text);
        }

        private void TextBoxGotKeyboardFocusHandler(object sender, KeyboardFocusChangedEventArgs e)
        {
            TextBoxHasFocus = true;
        }

        private void TextBoxLostKeyboardFocusHandler(object sender, KeyboardFocusChangedEventArgs e)
        {
            TextBoxHasFocus = false;
        }

        private void InnerControl_MouseEnter(object sender, MouseEventArgs e)
        {
            // The inner brushes are set after the shared handler runs, leaving a black border,
            // white text and the darker grey background whatever the status.
            Container_MouseEnter(sender, e);
            IsMouseCurrentlyOverControl = true;
            CurrentInnerBorderBrush = Brushes.Black;
            CurrentInnerForegroundBrush = Brushes.White;
            CurrentInnerBackgroundBrush = _DarkerGreyBrush;

        }

        private void InnerControl_MouseLeave(object sender, MouseEventArgs e)
        {
            Container_MouseLeave(sender, e);
            IsMouseCurrentlyOverControl = false;
            // Restores the brushes of the current status rather than fixed idle colours, so a
            // selected item looks selected again.
            ResetStatus();
        }

        public static readonly DependencyProperty IdleTextBackgroundBrushProperty =
            DependencyProperty.Register("IdleTextBackgroundBrush", typeof(SolidColorBrush), typeof(TextAnnotationItem),
                new PropertyMetadata(_LightGreyBrush, (dependencyObject, _) =>
                {
                    if (dependencyObject is not TextAnnotationItem textAnnotationItem)
                        return;
                    textAnnotationItem.ResetStatus();

                }));

        public SolidColorBrush IdleTextBackgroundBrush
        {
            get => (SolidColorBrush)GetValue(IdleTextBackgroundBrushProperty);
            set => SetValue(IdleTextBackgroundBrushProperty, value);
        }

        public static readonly DependencyProperty IdleTextForegroundBrushProperty =
            DependencyProperty.Register("IdleTextForegroundBrush", typeof(SolidColorBrush), typeof(TextAnnotationItem),
                new PropertyMetadata(Brushes.Black, (dependencyObject, _) =>
                {
                    if (dependencyObject is not TextAnnotationItem textAnnotationItem)
                        return;
                    textAnnotationItem.ResetStatus();

                }));

        public SolidColorBrush IdleTextForegroundBrush
        {
            get => (SolidColorBrush)GetValue(IdleTextForegroundBrushProperty);
            set => SetValue(IdleTextForegroundBrushProperty, value);
        }
    }
}
