using System;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Diagnostics;
using System.Windows.Media;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Events;
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Messages;
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Controls.Workspace
{
    /// <summary>
    /// Base class that defines behaviours and properties for an item that can be shown on an editor workspace
    /// </summary>
    public partial class EditorWorkspaceItem : EditorItemBase, IEditorWorkspaceItem
    {
        #region "Local Variables"
        private SolidColorBrush _CurrentBackgroundBrush;
        #endregion
        #region "Events"

        public event DragStartedEventHandler DragStarted;
        public event DragCompletedEventHandler DragCompleted;
        public event DragDeltaEventHandler DragDelta;
        public event ContainerMouseDownEventHandler ContainerMouseDown;
        public event ContainerMouseDoubleClickEventHandler ContainerMouseDoubleClick;
        public event ContainerMouseEnterEventHandler ContainerMouseEnter;
        public event ContainerMouseLeaveEventHandler ContainerMouseLeave;

        #endregion

        #region "Properties"

        /// <summary>
        /// Gets or sets the current background brush for the item
        /// </summary>
        public SolidColorBrush CurrentBackgroundBrush
        {
            get { return _CurrentBackgroundBrush; }
            set { SetProperty(ref _CurrentBackgroundBrush, value); }
        }

        /// <summary>
        /// Size of the item on the workspace (its minimum size while it is not laid out yet)
        /// </summary>
        public double ItemWidth => ActualWidth > 0 ? ActualWidth : MinWidth;

        public double ItemHeight => ActualHeight > 0 ? ActualHeight : MinHeight;

        #endregion
        /// <summary>
        /// Backgrounds of the item when idle, hovered and selected
        /// </summary>
        [ObservableProperty]
        private SolidColorBrush _IdleBackgroundBrush = Brushes.WhiteSmoke;

        [ObservableProperty]
        private SolidColorBrush _HoverBackgroundBrush = Brushes.LightSkyBlue;

        [ObservableProperty]
        private SolidColorBrush _SelectedBackgroundBrush = Brushes.DodgerBlue;

        #region "Public Methods"

        /// <summary>
        /// Hides the base CreateClone and returns whatever the derived CreateNewInstance returns,
        /// so it is null unless the derived item overrides that method.
        /// </summary>
        public new IEditorWorkspaceItem CreateClone(bool fromPreviewLayer = true) =>
            CreateNewInstance(fromPreviewLayer);

        /// <summary>
        /// Sets the item status of this control
        /// </summary>
        /// <param name="status">The new status</param>
        public override void SetStatus(EditorItemStatus status)
        {
            base.SetStatus(status);
            // Any status other than Idle, Hover or Selected leaves the current brush unchanged, so
            // a new status value needs its own case here.
            switch (status)
            {
                case EditorItemStatus.Idle:
                    CurrentBackgroundBrush = this.IdleBackgroundBrush;
                    break;
                case EditorItemStatus.Hovered:
                    CurrentBackgroundBrush = this.HoverBackgroundBrush;
                    break;
                case EditorItemStatus.Selected:
                    CurrentBackgroundBrush = this.SelectedBackgroundBrush;
                    break;
            }
        }

        /// <summary>
        /// Sends a message to the parent that has a messaging service
        /// </summary>
        /// <param name="text">The text to show</param>
        /// <param name="priority">The message priority</param>
        public void SendActivity(string text,MessagePriority priority = MessagePriority.Default)
        {
            var message = new AddMessageToEditorActivityMessage(text, priority);
            // Goes through ControlMessenger, so only recipients registered on that messenger see
            // the activity text.
            ControlMessenger.Send<AddMessageToEditorActivityMessage>(message);
        }

        /// <summary>
        /// Must be overridden for each control item. Creates a clone of this item. Moust be overriden
        /// </summary>
        /// <param name="fromPreviewLayer">True if the clone is requested from the toolbox, which means it hasn't got any parents</param>
        /// <returns>A clone/copy </returns>
        public virtual EditorWorkspaceItem CreateNewInstance(bool fromPreviewLayer = true)
        {
            // The base returns null; callers of CreateClone get null for any derived item that
            // does not override this.
            return null;
        }

        /// <summary>
        /// Copies any settings from another Workspace item into this new item - is used in CreateNewInstance - so we can keep any settings saved on a macro
        /// </summary>
        /// <param name="itemToCopyFrom">The item to copy the settings from</param>
        public virtual void CopySettings(EditorWorkspaceItem itemToCopyFrom)
        {

        }

        /// <summary>
        /// Reorder any IO in case they have been incorrectly ordered
        /// </summary>
        public virtual void ReorderIOs()
        {

        }

        /// <summary>
        /// Updates the visuals of the item
        /// </summary>
        public void UpdateVisuals() => UpdateLayout();

        #endregion
        /// <summary>
        /// Spawns a new item of theis type
        /// </summary>
        /// <returns>The spawned item</returns>
        public EditorWorkspaceItem SpawnNewInstance()
        {
            // Uses the runtime type, so the new item is the derived type, and it needs a public
            // parameterless constructor; settings are not copied, unlike CreateNewInstance with
            // CopySettings.
            return Activator.CreateInstance(this.GetType()) as EditorWorkspaceItem;
        }

        /// <summary>
        /// Called when an workspace item is created from Xaml
        /// </summary>
        public EditorWorkspaceItem(IMessenger messenger) : base(messenger)
        {
            // The field is set directly and change is raised by hand, so listeners bound before
            // construction ends see the idle brush without any status change being recorded.
            _CurrentBackgroundBrush = this.IdleBackgroundBrush;
            OnPropertyChanged(nameof(CurrentBackgroundBrush));
        }

        /// <summary>
        /// Called via deserialisation - DO NOT REMOVE!!!
        /// </summary>
        public EditorWorkspaceItem()
        {
            // Same starting state as the messenger constructor, so items built by deserialisation
            // begin with the idle brush too.
            _CurrentBackgroundBrush = this.IdleBackgroundBrush;
            OnPropertyChanged(nameof(CurrentBackgroundBrush));
        }

        #region "Protected Methods"

        /// <summary>
        /// Returns true if the item posseses the filter
        /// </summary>
        /// <param name="filter">The filter to check for</param>
        /// <returns>True if it has the filter, false if not</returns>
        public virtual bool DoesFilterStringMatch(string filter)
        {
            // The base matches no filter, so items that do not override this never show up in a
            // filtered list.
            return false;
        }

        /// <summary>
        /// Mouse enter, leave and down are not hooked here; derived items must attach
        /// Container_MouseEnter, Container_MouseLeave and Container_MouseDown themselves.
        /// </summary>
        protected void AddDefaultThumbEventHandler(Thumb thumb)
        {
            thumb.DragCompleted += Container_DragCompleted;
            thumb.DragDelta += Container_DragDelta;
            thumb.DragStarted += Container_DragStarted;
            thumb.MouseDoubleClick += Container_MouseDoubleClick;
        }

        protected void Container_MouseEnter(object sender, MouseEventArgs e)
        {
            OnContainerMouseEnter(e);
        }
        /// <summary>
        /// The generated command is named OnContainerMouseEnterCommand; hover never replaces
        /// Selected, so a selected item keeps its selected brush while the pointer passes over it.
        /// </summary>
        [RelayCommand]
        protected virtual void OnContainerMouseEnter(MouseEventArgs e)
        {
            ContainerMouseEnter?.Invoke(this, e);
            if (CurrentStatus == EditorItemStatus.Selected)
                return;
            SetStatus(EditorItemStatus.Hovered);
        }

        protected void Container_MouseLeave(object sender, MouseEventArgs e)
        {
            OnContainerMouseLeave(e);
        }
        /// <summary>
        /// Leaving returns the item to Idle only when it is not selected, so moving the pointer
        /// away never clears a selection.
        /// </summary>
        [RelayCommand]
        protected virtual void OnContainerMouseLeave(MouseEventArgs e)
        {
            ContainerMouseLeave?.Invoke(this, e);
            if (CurrentStatus == EditorItemStatus.Selected)
                return;
            SetStatus(EditorItemStatus.Idle);
        }

        protected void Container_MouseDown(object sender, MouseButtonEventArgs e)
        {
            OnContainerMouseDown( e);
        }
        [RelayCommand]
        protected virtual void OnContainerMouseDown(MouseButtonEventArgs e)
        {
            // Listeners run before the trace line, so a handler that throws stops the trace.
            ContainerMouseDown?.Invoke(this, e);
            Trace.TraceInformation("Mouse down on item " + this.ListName);
        }

        protected void Container_DragDelta(object sender, DragDeltaEventArgs e)
        {
            OnContainerDragDelta(e);
        }
        [RelayCommand]
        protected void OnContainerDragDelta(DragDeltaEventArgs e)
        {
            DragDelta?.Invoke(this, e);
        }

        protected void Container_DragCompleted(object sender, DragCompletedEventArgs e)
        {
            OnContainerDragCompleted(e);
        }
        [RelayCommand]
        protected void OnContainerDragCompleted(DragCompletedEventArgs e)
        {
            // Traced before listeners run, the reverse of drag start, so the completion is logged
            // even if a handler throws.
            Trace.TraceInformation("Drag completed for item " + this.ListName);
            DragCompleted?.Invoke(this, e);
        }

        protected void Container_DragStarted(object sender, DragStartedEventArgs e)
        {
            OnContainerDragStarted(e);
        }
        [RelayCommand]
        protected void OnContainerDragStarted(DragStartedEventArgs e)
        {
            DragStarted?.Invoke(this, e);
            Trace.TraceInformation("Drag started for item " + this.ListName);
        }

        protected void Container_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            OnContainerMouseDoubleClick(e);
        }

        /// <summary>
        /// Lets sources whose events carry plain EventArgs, not mouse args, raise the same double
        /// click event and command.
        /// </summary>
        protected void RaiseMouseDoubleClick(object sender, EventArgs e)
        {
            OnContainerMouseDoubleClick(e);
        }

        [RelayCommand]
        protected void OnContainerMouseDoubleClick(EventArgs e)
        {
            // Listeners receive the args as given, which may be plain EventArgs when raised
            // through RaiseMouseDoubleClick.
            ContainerMouseDoubleClick?.Invoke(this, e);

            Trace.TraceInformation("Mouse double click on item " + this.ListName);
        }
        #endregion
        #region helper properties

        /// <summary>
        /// Gets the name of the type as well as the listname - use this for debugging purposes so you know which item is firing the debug code
        /// </summary>
        public string TraceName
        {
            // Example: a derived type named Delay with list name "Wait" gives "Delay (Wait)".
            get { return this.GetType().Name + " (" + this.ListName + ")"; }
        }

        #endregion
    }
}
