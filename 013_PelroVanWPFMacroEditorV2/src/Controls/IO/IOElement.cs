/*
 * Base for the connector controls. It holds each connector's descriptive data and colours its
 * background from its selection, highlight, unusable and required state. It also turns mouse
 * events on the template grid into the IOElementMouseDown, IOElementMouseEnter and
 * IOElementMouseLeave events. Subclasses hook their root grid to the protected handlers in
 * OnApplyTemplate and override GetIOConnectorPoint. Hover colouring asks the static
 * AvailableSelectionStatus whether this element's direction can be picked right now.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;
using SiMon_Common.EventArguments;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Controls.IO
{
    public partial class IOElement : EditorItemBase, IIOElement, IEditorItem
    {
        /// <summary>
        /// Resting and state colours; UnusableMouseOverBackgroundColor also serves as the resting
        /// colour for unusable elements.
        /// </summary>
        protected static readonly SolidColorBrush NotSelectedRequiredBackgroundColor = Brushes.DarkSalmon;
        protected static readonly SolidColorBrush NotSelectedBackgroundColor = Brushes.White;

        protected static readonly SolidColorBrush SelectedBackgroundColor = Brushes.Green;
        protected static readonly SolidColorBrush HighlightedBackgroundColor = Brushes.Blue;

        protected static readonly SolidColorBrush SelectableMouseOverBackgroundColor = Brushes.LightGreen;
        protected static readonly SolidColorBrush NotSelectableMouseOverBackgroundColor = Brushes.Red;
        
        protected static readonly SolidColorBrush UnusableMouseOverBackgroundColor = Brushes.Red;

        /// <summary>
        /// Transparent only until the constructor's first UpdateCurrentBackgroundColor call
        /// replaces it.
        /// </summary>
        [ObservableProperty] private SolidColorBrush _CurrentBackgroundBrush = Brushes.Transparent;

        [ObservableProperty] private bool _IsTrigger = false;

        [ObservableProperty] private bool _IsConnectorLineVisible = true;

        private bool _CurrentlySelected = false;

        private bool _CurrentlyHighlighted = false;

        [ObservableProperty] private int _Degree = 0;

        [ObservableProperty] private double _LengthMultiplier = 1;

        /// <summary>
        /// NotifyPropertyChangedFor makes bindings to IsDataKonfigConnectionType refresh whenever
        /// this value changes.
        /// </summary>
        [ObservableProperty, NotifyPropertyChangedFor(nameof(IsDataKonfigConnectionType))]
        private MetaValueInputType _MetaValueInputType;

        [ObservableProperty] private bool _IsObsolete = false;

        [ObservableProperty]
        private bool _IsUnusable = false;
        
        /// <summary>
        /// Set only in the constructor; when true, mouse-down never raises IOElementMouseDown,
        /// while hover colouring still runs.
        /// </summary>
        private bool _IsReadOnly = false;

        public event EventHandler<PointerEventArgs> IOElementMouseDown;
        public event EventHandler IOElementMouseEnter;
        public event EventHandler IOElementMouseLeave;

        public IOElement(bool isReadOnly = false)
        {
            // Runs before callers set any flags, so the first colour is the plain not-selected
            // white.
            UpdateCurrentBackgroundColor();
            _IsReadOnly = isReadOnly;
        }

        public string IOName { get; set; }

        /// <summary>
        /// Reads mirror IOName; assignments are ignored.
        /// </summary>
        public string PName
        {
            get => IOName;
            set { }
        }

        public int Position { get; set; }

        /// <summary>
        /// Changing this does not recolour the element; UpdateCurrentBackgroundColor must run
        /// afterward for the required colour to appear.
        /// </summary>
        public bool IsRequired { get; set; }

        public bool IsPlaceholder { get; set; }

        public bool IsHidden { get; set; }

        public clsDataKonfig.DataKonfigTyp IODKType { get; set; }

        public string DisplayName { get; set; }

        public string FixedValue { get; set; }

        public IOElementType IOElementType { get; set; }

        /// <summary>
        /// Starts as null despite its non-nullable type, so GetParent returns null until a
        /// container assigns it.
        /// </summary>
        public IIOElementContainer IOParent { get; set; } = null!;

        /// <summary>
        /// Because this is static, one value governs hover colouring for all IOElement instances at
        /// once.
        /// </summary>
        public static AvailableSelectionStatus AvailableSelectionStatus { get; set; }

        public bool CurrentlySelected
        {
            get => _CurrentlySelected;
            set
            {
                // The colour is recomputed even when the value did not change.
                SetProperty(ref _CurrentlySelected, value);
                UpdateCurrentBackgroundColor();
            }
        }

        public bool CurrentlyHighlighted
        {
            get => _CurrentlyHighlighted;
            set
            {
                SetProperty(ref _CurrentlyHighlighted, value);
                UpdateCurrentBackgroundColor();
            }
        }

        public bool IsDataKonfigConnectionType => MetaValueInputType == MetaValueInputType.DataKonfig;

        public virtual Point GetIOConnectorPoint()
        {
            return new Point(0, 0);
        }

        public void UpdateCurrentBackgroundColor()
        {
            // Checks run in priority order: selected, then highlighted, then unusable, then
            // required, then white. A selected, required element therefore stays green.
            if (CurrentlySelected)
                CurrentBackgroundBrush = SelectedBackgroundColor;
            else if (CurrentlyHighlighted)
                CurrentBackgroundBrush = HighlightedBackgroundColor;
            else if (IsUnusable)
                CurrentBackgroundBrush = UnusableMouseOverBackgroundColor;
            else if (IsRequired)
                CurrentBackgroundBrush = NotSelectedRequiredBackgroundColor;
            else
                CurrentBackgroundBrush = NotSelectedBackgroundColor;
        }

        protected void IOElementMouseEnterHandler(object sender, MouseEventArgs e)
        {
            if (CurrentlySelected)
            {
                CurrentBackgroundBrush = SelectedBackgroundColor;
            }
            else
            {
                // A highlighted but unselected element shows the hover colour here, not blue,
                // until the mouse leaves.
                var isSelectable = IsSelectable(AvailableSelectionStatus);
                CurrentBackgroundBrush = isSelectable ? 
                    SelectableMouseOverBackgroundColor :
                    NotSelectableMouseOverBackgroundColor;
            }

            OnMouseEnter();
            RaiseIOElementMouseEnter();
        }

        protected virtual void OnMouseEnter()
        { }

        protected bool IsSelectable(AvailableSelectionStatus currentStatus)
        {
            // Inputs accept SelectInput or SelectAny, outputs accept SelectOutput or SelectAny,
            // and any other type accepts only SelectAny. For example, an output hovered under
            // SelectInput turns red.
            return IOElementType switch
            {
                IOElementType.Input => currentStatus is AvailableSelectionStatus.SelectInput 
                    or AvailableSelectionStatus.SelectAny,
                IOElementType.Output => currentStatus is AvailableSelectionStatus.SelectOutput 
                    or AvailableSelectionStatus.SelectAny,
                _ => currentStatus == AvailableSelectionStatus.SelectAny
            };
        }

        protected void IOElementMouseLeaveHandler(object sender, MouseEventArgs e)
        {
            UpdateCurrentBackgroundColor();

            OnMouseLeave();
            RaiseIOElementMouseLeave();
        }

        protected virtual void OnMouseLeave()
        { }

        protected void IOElementMouseDownHandler(object sender, MouseButtonEventArgs e)
        {
            if(_IsReadOnly)
                return;
            
            if(e.ChangedButton == MouseButton.Right)
                return;
            
            // Passes this element as the sender, not the grid that was clicked.
            RaiseIOElementMouseDown(this, e);
        }

        private void RaiseIOElementMouseDown(object sender, MouseButtonEventArgs e)
        {
            // The casts copy the numeric values of WPF's MouseButtonState and MouseButton into the
            // SiMon enums unchanged.
            var eventArgs = new PointerEventArgs
            {
                PointerState = (SiMon_Common.Enums.PointerState)e.ButtonState,
                PointerType = (SiMon_Common.Enums.PointerType)e.ChangedButton,
                PointerCount = e.ClickCount
            };

            IOElementMouseDown?.Invoke(sender, eventArgs);
        }

        private void RaiseIOElementMouseEnter()
        {
            IOElementMouseEnter?.Invoke(this, EventArgs.Empty);
        }

        private void RaiseIOElementMouseLeave()
        {
            IOElementMouseLeave?.Invoke(this, EventArgs.Empty);
        }

        public IIOElementContainer? GetParent()
        {
            return IOParent;
        }

        public IOElementType GetIOElementType()
        {
            return IOElementType;
        }

        public virtual string? GetDisplayName()
        {
            return DisplayName;
        }
    }
}
