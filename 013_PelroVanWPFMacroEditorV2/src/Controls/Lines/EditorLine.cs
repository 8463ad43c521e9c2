/*
 * Base class for the editor's connection lines. It holds the line's stroke brush and follows
 * whether an attached macro object is active, so that ShowDeactivatedMacro can be bound. It also
 * relays close, properties-updated and toggle requests to outside handlers. Setting MacroInstance
 * subscribes to that macro's PropertyChanged, so IsActive tracks its istAktiv field. Toggling
 * never flips IsActive itself: it sends a ToggleMacroIsActiveMessage by macro name through
 * ControlMessenger. The new state then comes back through PropertyChanged. Hit-testing is virtual
 * and reports no hit unless a subclass overrides it.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.Models;
using SiMon_Classes;
using System.Windows;
using System.Windows.Media;
using System.ComponentModel;

namespace PelroVan.WPF.MacroEditorV2.Controls.Lines
{
    public partial class EditorLine : EditorItemBase
    {
        /// <summary>
        /// Stroke of the line when idle, hovered and selected
        /// </summary>
        protected static readonly SolidColorBrush IdleStrokeBrush = Brushes.Black;
        /// <summary>
        /// All three brushes are static and shared by every line; the predefined WPF Brushes are
        /// frozen, so one instance can be shared by all lines.
        /// </summary>
        protected static readonly SolidColorBrush HoverStrokeBrush = Brushes.DodgerBlue;
        protected static readonly SolidColorBrush SelectedStrokeBrush = Brushes.OrangeRed;

        #region Constructor

        protected EditorLine()
        {
            // Assigning the backing field skips the generated setter's notification, so the change
            // is announced explicitly on the next line.
            _LineStrokeColor = IdleStrokeBrush;
            OnPropertyChanged(nameof(LineStrokeColor));
        }

        #endregion

        #region Events

        public event EventHandler<EditorPathPropertiesUpdatedEventArgs>? PropertiesUpdated;
        public event RoutedEventHandler? Close;

        #endregion

        #region Observable properties

        [ObservableProperty]
        private bool _IsMenuVisible;

        [ObservableProperty]
        private SolidColorBrush _LineStrokeColor;

        [ObservableProperty]
        [NotifyPropertyChangedFor(nameof(ShowDeactivatedMacro))]
        private bool _IsActivityVisible;

        [ObservableProperty]
        [NotifyPropertyChangedFor(nameof(ShowDeactivatedMacro))]
        private bool _IsActive;

        /// <summary>
        /// True only while a macro is attached and its istAktiv is 0: a macro with istAktiv 0 gives
        /// IsActivityVisible true and IsActive false, so this is true, while clearing the macro
        /// makes it false whatever IsActive holds.
        /// </summary>
        public bool ShowDeactivatedMacro => IsActivityVisible && !IsActive;

        private SiMon_Classes.clsMacro? _MacroInstance;
        public SiMon_Classes.clsMacro? MacroInstance
        {
            get => _MacroInstance;
            set
            {
                if (_MacroInstance is not null)
                {
                    // Detach from the previous macro first so that its later changes no longer
                    // reach this line.
                    _MacroInstance.PropertyChanged -= MacroInstancePropertyChangedHandler;
                }
                _MacroInstance = value;
                if (_MacroInstance is not null)
                {
                    IsActive = _MacroInstance.istAktiv != 0;
                    IsActivityVisible = true;
                    _MacroInstance.PropertyChanged += MacroInstancePropertyChangedHandler;
                }
                else
                {
                    // IsActive keeps its last value, but ShowDeactivatedMacro still turns false
                    // because visibility is off.
                    IsActivityVisible = false;
                }
            }
        }

        #endregion

        #region CollisionItem

        public virtual bool IsHitByPoint(Point hitTestPoint)
        {
            return false;
        }

        public virtual bool IsHitByCircle(CircleCollider collisionItem)
        {
            return false;
        }

        public virtual bool IsHitByRect(Rect collisionItem)
        {
            return false;
        }

        #endregion

        #region Commands

        protected void CloseLine(RoutedEventArgs? e = null)
        {
            // Callers that pass no arguments get a fresh RoutedEventArgs, so Close handlers never
            // receive null.
            e ??= new RoutedEventArgs();
            Close?.Invoke(this, e);
        }

        protected void RaisePropertiesUpdated(ExtendedEditorPathProperties properties)
        {
            PropertiesUpdated?.Invoke(this, new EditorPathPropertiesUpdatedEventArgs(properties));
        }

        #endregion

        #region Event handling

        protected void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            CloseLine(e);
        }

        protected void MacroInstancePropertyChangedHandler(object? sender, PropertyChangedEventArgs e)
        {
            // Reads the state from the sender rather than the field, and recomputes on any
            // property change, not only istAktiv.
            if (sender is not clsMacro MacroInstance)
                return;

            bool newValue = MacroInstance.istAktiv != 0;
            IsActive = newValue;
        }

        protected void ToggleActivityButton_Click(object sender, RoutedEventArgs e)
        {
            if (MacroInstance is null)
                return;

            // The macro is identified by sName; IsActive is left alone here and changes only when
            // the macro raises PropertyChanged.
            ToggleMacroIsActiveMessage message = new(MacroInstance.sName);
            ControlMessenger.Send(message);
        }

        #endregion

        #region LoadEvents

        protected bool _InitialLoadDone = false;

        private void EditorLine_Loaded(object sender, RoutedEventArgs e)
        {
            // Only handle the first loading event
            if (_InitialLoadDone)
                return;
            // WPF can raise Loaded again when an element re-enters the visual tree, so this flag
            // limits the message to one send per instance.
            _InitialLoadDone = true;

            UpdateConnectionAfterLoadMessage message = new UpdateConnectionAfterLoadMessage(this);
            ControlMessenger.Send(message);
        }

        #endregion
    }
}
