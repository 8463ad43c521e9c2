/*
 * A WPF workspace item that stands for one clsDataKonfig in the macro editor and carries one input
 * and one output IO element. It can be built from a configuration, with IO creation optionally
 * deferred to the first Loaded event, or rebuilt from saved item data with the IO IDs restored.
 * Mouse events from its IO elements are re-raised as this item's IOElementSelected, MouseEnter and
 * MouseLeave events. Context menu entries raise ChangeDatakonfig or InspectDatakonfigChanges with
 * the configuration. Hover state is broadcast through the messenger keyed by ListName, so every
 * other item with the same name mirrors it in Receive.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Shapes;

using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;

using SiMon_Classes;
using SiMon_Simulation.Editor.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Events;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Events.Arguments;

namespace PelroVan.WPF.MacroEditorV2.Controls.Workspace
{
    [System.Diagnostics.DebuggerDisplay("DK Item {DisplayName}")]
    public partial class DataKonfigItem :
        EditorWorkspaceItem,
        IIOElementContainer,
        IEditorItem,
        IChangeDKValue,
        IInspectDKChanges,
        ICleanUp,
        IDataItem<DataKonfigItemData>,
        IDataItem,
        IRecipient<ChangeDatakonfigStatusMessage>
    {
        /// <summary>
        /// Both stay null until InitialiseItem runs, which happens on the first Loaded event when
        /// the first constructor is given initialiseAfterLoaded true.
        /// </summary>
        [ObservableProperty] private DataKonfigIOElement _InputItem;
        [ObservableProperty] private DataKonfigIOElement _OutputItem;

        [ObservableProperty] private string _DisplayName;

        /// <summary>
        /// When true, CreateIO makes the input element hidden and collapsed, so only the output is
        /// shown.
        /// </summary>
        [ObservableProperty] private bool _IsReadOnly;
        /// <summary>
        /// Chooses which context menu entry is visible (toggle for bool, update otherwise) and
        /// gates ToggleDKValue.
        /// </summary>
        [ObservableProperty] private bool _IsBoolDatakonfig;

        /// <summary>
        /// Only the second constructor assigns this, so items built from a bare configuration
        /// return null from BaseData.
        /// </summary>
        [ObservableProperty] private DataKonfigItemData _Data; 

        public DataItemBase BaseData => Data;

        public event EventHandler<IOElementEventArgs> IOElementSelected;
        public event EventHandler<IOElementEventArgs> IOElementMouseEnter;
        public event EventHandler<IOElementEventArgs> IOElementMouseLeave;
        public event DatakonfigChangeHandler ChangeDatakonfig;
        public event InspectDatakonfigChangesHandler InspectDatakonfigChanges;

        public string ItemDescription => $"DataKonfigItem ({UsedDataKonfig.sName})";

        private Path _InputContainer;
        private Path _OutputContainer;

        private Thumb _ContentThumb;

        private ContextMenu _ContextMenu;
        /// <summary>
        /// Passed to every IO element created here, used to collapse the context menu, and copied
        /// into clones by CreateNewInstance.
        /// </summary>
        private bool _IsEditorReadOnly;

        /// <summary>
        /// dataKonfig must not be null, because its valuetyp is read directly in this constructor.
        /// </summary>
        public DataKonfigItem(
            clsDataKonfig dataKonfig,
            IMessenger messenger,
            bool initialiseAfterLoaded = true,
            bool dkIsReadOnly = false,
            bool isEditorReadOnly = false)
            : base(messenger)
        {
            Height = 32;
            HorizontalAlignment = HorizontalAlignment.Left;
            VerticalAlignment = VerticalAlignment.Top;

            UsedDataKonfig = dataKonfig;
            IsReadOnly = dkIsReadOnly;
            IsBoolDatakonfig = dataKonfig.valuetyp == clsDataKonfig.DataKonfigTyp._Bool;

            _IsEditorReadOnly = isEditorReadOnly;

            // Deferred creation leaves InputItem and OutputItem null until the control is loaded;
            // passing false makes them usable immediately after construction.
            if (initialiseAfterLoaded)
            {
                Loaded += DataKonfigItem_Loaded_CreateIOs;
            }
            else
            {
                InitialiseItem();
            }
        }

        /// <summary>
        /// Rebuilds an item from saved data. The configuration must be present in
        /// itemData.DataKonfig, otherwise ArgumentException is thrown. Read-only state is taken
        /// from inputData.IsHidden, matching how CreateIO marks a read-only item's input as hidden.
        /// </summary>
        public DataKonfigItem(
            DataKonfigItemData itemData, 
            IMessenger messenger, 
            IOItemData inputData, 
            IOItemData outputData, 
            bool isEditorReadOnly = false)
            : base(messenger)
        {
            Height = 32;
            HorizontalAlignment = HorizontalAlignment.Left;
            VerticalAlignment = VerticalAlignment.Top;

            Data = itemData;

            UsedDataKonfig = itemData.DataKonfig ?? throw new ArgumentException("itemData does not have its DataKonfig property set.");
            IsReadOnly = inputData.IsHidden;
            IsBoolDatakonfig = UsedDataKonfig.valuetyp == clsDataKonfig.DataKonfigTyp._Bool;

            _IsEditorReadOnly = isEditorReadOnly;

            // IO elements are created synchronously here so that the saved IDs can be copied onto
            // them below.
            InitialiseItem();

            if (_InputItem is not null 
                && _OutputItem is not null)
            {
                // Gives the recreated elements the same IDs they had when saved, instead of the
                // ones assigned at creation.
                _InputItem.ID = inputData.ID;
                _OutputItem.ID = outputData.ID;
            }
        }

        /// <summary>
        /// Each template part is looked up by name and skipped when absent, so a template without
        /// some parts still works.
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            _InputContainer = Template.FindName("PART_InputContainerPath", this) as Path;
            AddIOContainerPathHandler(_InputContainer);

            _OutputContainer = Template.FindName("PART_OutputContainerPath", this) as Path;
            AddIOContainerPathHandler(_OutputContainer);

            _ContentThumb = Template.FindName("PART_ContentThumb", this) as Thumb;
            if (_ContentThumb is not null)
                AddDefaultThumbEventHandler(_ContentThumb);

            _ContextMenu = Template.FindName("PART_ContextMenu", this) as ContextMenu;
            if (_ContextMenu is not null)
            {
                // Only the menu's visibility changes; the click handlers below are still attached.
                if (_IsEditorReadOnly)
                    _ContextMenu.Visibility = Visibility.Collapsed;

                if (Template.FindName("PART_UpdateDKValueMenuItem", this) is MenuItem updateDKValueMenuItem)
                {
                    // Example: for a _Bool configuration the update entry is collapsed and the
                    // toggle entry is shown; for any other type it is the reverse.
                    updateDKValueMenuItem.Visibility = IsBoolDatakonfig ? Visibility.Collapsed : Visibility.Visible;
                    updateDKValueMenuItem.Click += UpdateDKValue_Click;
                }

                if (Template.FindName("PART_ToggleDKValueMenuItem", this) is MenuItem toggleValueMenuItem)
                {
                    toggleValueMenuItem.Visibility = IsBoolDatakonfig ? Visibility.Visible : Visibility.Collapsed;
                    toggleValueMenuItem.Click += ToggleDKValue_Click;
                }

                if (Template.FindName("PART_InspectValueChanges", this) is MenuItem inspectValueChangesItem)
                {
                    inspectValueChangesItem.Click += InspectValueChanges_Click;
                }
            }
        }

        /// <summary>
        /// Read-only items never change the shared status. Otherwise leaving sends Idle and
        /// entering sends Hovered to every item with the same ListName.
        /// </summary>
        protected override void OnContainerMouseLeave(System.Windows.Input.MouseEventArgs e)
        {
            base.OnContainerMouseLeave(e);
            if (CurrentStatus == SiMon_Classes.EditorItemStatus.ReadOnly) return;

            RaiseChangeDatakonfigStatus(EditorItemStatus.Idle);
        }

        protected override void OnContainerMouseEnter(System.Windows.Input.MouseEventArgs e)
        {
            base.OnContainerMouseEnter(e);
            if (CurrentStatus == SiMon_Classes.EditorItemStatus.ReadOnly) return;

            RaiseChangeDatakonfigStatus(EditorItemStatus.Hovered);
        }

        /// <summary>
        /// Unlike enter and leave, a mouse down resets the shared status to Idle even for read-only
        /// items.
        /// </summary>
        protected override void OnContainerMouseDown(System.Windows.Input.MouseButtonEventArgs e)
        {
            base.OnContainerMouseDown(e);

            RaiseChangeDatakonfigStatus(EditorItemStatus.Idle);
        }

        /// <summary>
        /// An empty or whitespace filter, or "*", matches everything. Otherwise the filter is
        /// matched as a case-insensitive substring of sName, so "temp" matches "Room_Temp".
        /// </summary>
        public override bool DoesFilterStringMatch(string filter)
        {
            if (string.IsNullOrWhiteSpace(filter)) return true;

            if (filter.Equals("*")) return true;

            if (UsedDataKonfig.sName.Contains(filter, StringComparison.InvariantCultureIgnoreCase)) return true;

            return false;
        }

        /// <summary>
        /// Detaches the handlers attached in CreateIO. GetInputs and GetOutputs return empty lists
        /// rather than null, so calling this before the IOs exist does nothing.
        /// </summary>
        public void CleanUp()
        {
            List<IIOElement> inputs = GetInputs();
            List<IIOElement> outputs = GetOutputs();

            if (inputs is not null)
            {
                foreach (IIOElement item in inputs)
                {
                    item.IOElementMouseDown -= IOElementMouseDownHandler;
                    item.IOElementMouseEnter -= IOElementMouseEnterHandler;
                    item.IOElementMouseLeave -= IOElementMouseLeaveHandler;
                }
            }

            if (outputs is not null)
            {
                foreach (IIOElement item in outputs)
                {
                    item.IOElementMouseDown -= IOElementMouseDownHandler;
                    item.IOElementMouseEnter -= IOElementMouseEnterHandler;
                    item.IOElementMouseLeave -= IOElementMouseLeaveHandler;
                }
            }
        }

        #region Item IO-elements 

        /// <summary>
        /// Registered as a dependency property so the control template can bind to the
        /// configuration.
        /// </summary>
        public static readonly DependencyProperty UsedDataKonfigProperty = DependencyProperty.Register("UsedDataKonfig",
            typeof(clsDataKonfig), typeof(DataKonfigItem), new PropertyMetadata(null));

        public clsDataKonfig UsedDataKonfig
        {
            get => (clsDataKonfig)GetValue(UsedDataKonfigProperty);
            set => SetValue(UsedDataKonfigProperty, value);
        }

        #endregion

        #region Constructor Workflow

        private void AddIOContainerPathHandler(Path path)
        {
            if (path is null) return;

            path.MouseEnter += Container_MouseEnter;
            path.MouseLeave += Container_MouseLeave;
        }

        private void DataKonfigItem_Loaded_CreateIOs(object sender, RoutedEventArgs e)
        {
            // The handler removes itself first so that a later Loaded event, such as after
            // re-adding the control to the tree, does not create a second pair of IO elements.
            Loaded -= DataKonfigItem_Loaded_CreateIOs;

            InitialiseItem();
        }

        private void InitialiseItem()
        {
            SetBasicDKProperties();
            CreateIOs();
        }

        /// <summary>
        /// ListName is the key used by status messages and the search list. Both names stay unset
        /// when no configuration is present, which also silences RaiseChangeDatakonfigStatus.
        /// </summary>
        private void SetBasicDKProperties()
        {
            clsDataKonfig data = UsedDataKonfig;
            if (data is null) return;

            ListName = data.sName;
            DisplayName = data.sName;
        }

        private void CreateIOs()
        {
            InputItem = CreateIO(IOElementType.Input);
            OutputItem = CreateIO(IOElementType.Output);
        }

        /// <summary>
        /// The copy is created with initialiseAfterLoaded false, so its IO elements exist at once.
        /// It shares the configuration, both read-only flags and the messenger.
        /// </summary>
        public override EditorWorkspaceItem CreateNewInstance(bool fromPreviewLayer = true)
        {
            return new DataKonfigItem(UsedDataKonfig, ControlMessenger, initialiseAfterLoaded: false, IsReadOnly, _IsEditorReadOnly)
            { ControlMessenger = this.ControlMessenger };
        }

        /// <summary>
        /// Each element is named after its type ("Input" or "Output") and parented to this item.
        /// Only the input is ever hidden, and only when IsReadOnly is set.
        /// </summary>
        private DataKonfigIOElement CreateIO(IOElementType IOtype)
        {
            DataKonfigIOElement ioElement = new DataKonfigIOElement(IOtype, _IsEditorReadOnly)
            {
                IOName = IOtype.ToString(),
                IOElementType = IOtype,
            };

            ioElement.IOElementMouseDown += IOElementMouseDownHandler;
            ioElement.IOElementMouseEnter += IOElementMouseEnterHandler;
            ioElement.IOElementMouseLeave += IOElementMouseLeaveHandler;

            ioElement.IOParent = this;

            ioElement.IsHidden = IOtype == IOElementType.Input && IsReadOnly;
            ioElement.Visibility = (IOtype == IOElementType.Input && IsReadOnly) 
                ? Visibility.Collapsed : Visibility.Visible;

            return ioElement;
        }

        /// <summary>
        /// These handlers forward IO element events as this item's events and ignore senders that
        /// are not IOElement.
        /// </summary>
        private void IOElementMouseDownHandler(object sender, SiMon_Common.EventArguments.PointerEventArgs e)
        {
            if (sender is not IOElement element) return;

            OnIOElementSelected(this, element); 
        }

        private void IOElementMouseEnterHandler(object sender, EventArgs e)
        {
            if (sender is not IOElement element) return;

            OnIOElementMouseEnter(this, element);
        }

        private void IOElementMouseLeaveHandler(object sender, EventArgs e)
        {
            if (sender is not IOElement element) return;

            OnIOElementMouseLeave(this, element);
        }
        #endregion

        #region Event Invokation 

        private void OnIOElementSelected(object sender, IOElement element)
        {
            IOElementSelected?.Invoke(this, new IOElementEventArgs(element));
        }

        private void OnIOElementMouseEnter(object sender, IOElement element)
        {
            IOElementMouseEnter?.Invoke(this, new IOElementEventArgs(element));
        }

        private void OnIOElementMouseLeave(object sender, IOElement element)
        {
            IOElementMouseLeave?.Invoke(this, new IOElementEventArgs(element));
        }

        private void RaiseDatakonfigChange()
        {
            ChangeDatakonfig?.Invoke(this, new DatakonfigChangeEventArgs(UsedDataKonfig));
        }

        /// <summary>
        /// When no timestamp is given, the local current time is used.
        /// </summary>
        private void RaiseDatakonfigChange(object value, DateTime? timestamp = null)
        {
            DateTime usedTimestamp = timestamp ?? DateTime.Now;

            ChangeDatakonfig?.Invoke(this, new DatakonfigChangeEventArgs(UsedDataKonfig, value, usedTimestamp));
        }

        private void RaiseInspectDatakonfigChanges()
        {
            InspectDatakonfigChanges?.Invoke(this, new InspectDatakonfigChangesEventArgs(UsedDataKonfig));
        }

        /// <summary>
        /// Nothing is sent while ListName is null, that is, before SetBasicDKProperties has run or
        /// when it found no configuration.
        /// </summary>
        private void RaiseChangeDatakonfigStatus(EditorItemStatus status)
        {
            if (ListName is null) return;

            ControlMessenger.Send(new ChangeDatakonfigStatusMessage(ListName, status, this));
        }

        #endregion

        #region Working functions 

        /// <summary>
        /// Each call returns a new list with zero or one element, so callers may modify it freely.
        /// </summary>
        public List<IIOElement> GetInputs()
        {
            return InputItem is null ? new() : [InputItem];
        }

        public List<IIOElement> GetOutputs()
        {
            return OutputItem is null ? new() : [OutputItem];
        }

        #endregion

        #region Event Handlers 

        private void DatakonfigItem_MouseDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            OnDatakonfigItemMouseDown(e);
        }

        /// <summary>
        /// Only the right button is handled. The event is marked handled before the context menu is
        /// opened.
        /// </summary>
        [RelayCommand]
        private void OnDatakonfigItemMouseDown(System.Windows.Input.MouseButtonEventArgs e)
        {
            if (e.ChangedButton != System.Windows.Input.MouseButton.Right) return;

            e.Handled = true;

            if (_ContextMenu is not null)
            {
                _ContextMenu.IsOpen = true;
            }
        }

        private void UpdateDKValue_Click(object sender, RoutedEventArgs e)
        {
            UpdateDKValue();
        }

        /// <summary>
        /// Raises ChangeDatakonfig with the configuration only and no new value or timestamp.
        /// </summary>
        [RelayCommand]
        private void UpdateDKValue()
        {
            RaiseDatakonfigChange();
        }

        private void ToggleDKValue_Click(object sender, RoutedEventArgs e)
        {
            ToggleDKValue();
        }

        /// <summary>
        /// Reads the last boolean value with IsInitialData true and a default of 1, then inverts
        /// it: 0 becomes 1 and any other value becomes 0. With no stored value the default of 1
        /// yields 0, and the change is raised with the current time.
        /// </summary>
        [RelayCommand]
        private void ToggleDKValue()
        {
            if (!IsBoolDatakonfig) return;

            clsDataKonfig dataKonfig = UsedDataKonfig;
            if (dataKonfig is null) return;

            int value = dataKonfig.get_lastvaluebool(IsInitialData: true, defaultwert: 1);
            int newValue = (value == 0) ? 1 : 0;

            RaiseDatakonfigChange(newValue);
        }

        private void InspectValueChanges_Click(object sender, RoutedEventArgs e)
        {
            InspectValueChanges();
        }

        [RelayCommand]
        private void InspectValueChanges()
        {
            RaiseInspectDatakonfigChanges();
        }

        /// <summary>
        /// Applies hover status sent by other items with the same ListName. The item's own messages
        /// are skipped, and a read-only item keeps its status.
        /// </summary>
        public void Receive(ChangeDatakonfigStatusMessage message)
        {
            if (
                ListName == message.DkName
                && message.Sender != this
                && CurrentStatus != EditorItemStatus.ReadOnly
                )
            {
                SetStatus(message.Status);
            }
        }

        #endregion
    }
}
