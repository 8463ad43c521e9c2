/*
 * Edits one IO element of the macro editor: its display name, whether its input comes from a
 * data-configuration entry or a fixed value, the fixed value itself and its position. The
 * constructor copies these from the element before the PropertyChanged handler is attached, so
 * only later edits mark properties unsaved. That handler also rechecks whether a fixed value
 * matches the element's configuration value type. Saving writes each unsaved supported property
 * through the editor item cache. It asks for confirmation first when a switch to a fixed value
 * would remove an existing connection.
 */
using SiMon_Classes;
using SiMon_Common.Enums;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages.Async;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Models;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.MacroEditorV2.Controls.Information
{
    public partial class IOElementItemSettings : EditorItemSettingsBase
    {
        private readonly EditorItemCache _ItemCache;

        private string _DisplayName = "";
        public string DisplayName
        {
            get => _DisplayName;
            set => SetProperty(ref _DisplayName, value);
        }

        private IOElementType _IOElementType;
        public IOElementType IOElementType
        {
            get => _IOElementType;
            set => SetProperty(ref _IOElementType, value);
        }

        private MetaValueInputType _MetaValueInputType;
        public MetaValueInputType MetaValueInputType
        {
            get => _MetaValueInputType;
            set => SetProperty(ref _MetaValueInputType, value);
        }

        private clsDataKonfig.DataKonfigTyp _DataKonfigValueType;
        public clsDataKonfig.DataKonfigTyp DataKonfigValueType
        {
            get => _DataKonfigValueType;
            set => SetProperty(ref _DataKonfigValueType, value);
        }

        private string _FixedValue = "";
        public string FixedValue
        {
            get => _FixedValue;
            set => SetProperty(ref _FixedValue, value);
        }

        private bool _IsObsolete;
        public bool IsObsolete
        {
            get => _IsObsolete;
            set => SetProperty(ref _IsObsolete, value);
        }

        private int _Position;
        public int Position
        {
            get => _Position;
            set => SetProperty(ref _Position, value);
        }

        private bool _IsValueImplausible;
        public bool IsValueImplausible
        {
            get => _IsValueImplausible;
            set => SetProperty(ref _IsValueImplausible, value);
        }

        private bool _CheckValuePlausibility = true;
        public bool CheckValuePlausibility
        {
            get => _CheckValuePlausibility;
            set => SetProperty(ref _CheckValuePlausibility, value);
        }

        /// <summary>
        /// Typed copy of the element that is also stored in _Item; the save handler reads this
        /// field, which CleanUp leaves set.
        /// </summary>
        private readonly IOElement _IOItem;
        private readonly ISimonDialogService _DialogService;

        public IOElementItemSettings( EditorItemCache itemCache, ISimonDialogService dialogService, IOElement item) : base()
        {
            InitializeComponent();

            _ItemCache = itemCache;
            _Item = item;
            _DialogService = dialogService;

            _IOItem = item;

            this.DisplayName = item.DisplayName ?? "Unnamed io";
            this.IOElementType = item.IOElementType;
            this.MetaValueInputType = item.MetaValueInputType;
            // The element's configuration value type; CheckPlausibility tests fixed values against
            // this format.
            this.DataKonfigValueType = item.IODKType;
            this.FixedValue = item.FixedValue ?? "";
            this.IsObsolete = item.IsObsolete;
            this.Position = item.Position;

            // Attached after the initial assignments, so loading the element does not record any
            // property as unsaved.
            PropertyChanged += IOElementItemSettings_PropertyChanged;

            // Checking a radio button can raise its Checked event, which goes through
            // RadioButton_Checked and assigns the type already loaded. Other input types leave
            // both buttons as they are.
            switch (item.MetaValueInputType)
            {
                case MetaValueInputType.DataKonfig:
                    DataKonfig_RadioButton.IsChecked = true;
                    break;
                case MetaValueInputType.FixValue:
                    FixValue_RadioButton.IsChecked = true;
                    break;
            }
        }

        private void IOElementItemSettings_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var propName = e.PropertyName;
            // Every named property change is recorded as unsaved, including IsValueImplausible.
            // Its changes re-enter this handler but fall outside the switch, so no loop forms.
            if (string.IsNullOrWhiteSpace(propName)) return;

            SetUnsaved(propName);

            switch (propName)
            {
                case nameof(MetaValueInputType):
                case nameof(FixedValue):
                case nameof(CheckValuePlausibility):
                    CheckPlausibility();
                    break;
            }
        }

        public override void CleanUp()
        {
            _Item = null;
        }
        private async void SaveChanges_Button_Click(object sender, RoutedEventArgs e)
        {
            if (this._IOItem is not IOElement item) return;

            if (!HasUnsavedChanges)
            {
                RaiseToastMessage("No changes to save");
                return;
            }

            // Lists only the properties actually written, so a declined input-type switch is left
            // out of what OnItemSaved receives.
            var savedProperties = new List<string>();

            if (_UnsavedProperties.Contains(nameof(DisplayName)))
            {
                _ItemCache.UpdateDisplayName(item, DisplayName);
                savedProperties.Add(nameof(DisplayName));
            }
            if (_UnsavedProperties.Contains(nameof(MetaValueInputType)))
            {
                var handled = await HandleCheckMetaValueInputSwitch(item);
                if (handled)
                {
                    _ItemCache.UpdateInputMetaValueType(item, MetaValueInputType);
                    savedProperties.Add(nameof(MetaValueInputType));
                }
            }
            // FixedValue and Position are written whenever they were edited, whether or not the
            // input-type switch went through.
            if (_UnsavedProperties.Contains(nameof(FixedValue)))
            {
                _ItemCache.UpdateInputFixValue(item, FixedValue);
                savedProperties.Add(nameof(FixedValue));
            }
            if (_UnsavedProperties.Contains(nameof(Position)))
            {
                _ItemCache.UpdateIOPosition(item, Position);
                savedProperties.Add(nameof(Position));
            }

            HasUnsavedChanges = false;
            OnItemSaved(item, savedProperties);
        }

        private async Task<bool> HandleCheckMetaValueInputSwitch(IOElement item)
        {
            // item.MetaValueInputType is the stored type, while MetaValueInputType is the one
            // chosen in this control.
            var itemType = item.MetaValueInputType;
            var currentType = MetaValueInputType;
            if (itemType == currentType) return true;

            // Only a switch from DataKonfig to FixValue needs confirmation; any other switch is
            // saved without asking.
            if (itemType != MetaValueInputType.DataKonfig || currentType != MetaValueInputType.FixValue) return true;

            // With no existing connection for the element there is nothing to remove, so the
            // switch goes ahead.
            var hasConnection = _ItemCache.HasConnection(item);
            if (!hasConnection) return true;

            var result = await _DialogService.SendYesNoCancelRequest("Continue saving?", "Setting the input data type to fixed value will remove the existing connection. Continue?", "macroeditor_remove_existing_connection", YesNoCancelDialogButtonFocus.Negative, true, YesNoCancelDialogResult.Yes, DialogIconKind.Warning);

            // A null result declines the save but leaves the chosen type unchanged in the control.
            if (result is null) return false;

            var selectedResult = result.Result;

            // Example: stored DataKonfig, chosen FixValue, connection present, and the user
            // answers No. The control is set back to DataKonfig, which marks the type unsaved
            // again and rechecks plausibility, and false is returned, so the type is not written.
            if (selectedResult != YesNoCancelDialogResult.Yes)
            {
                MetaValueInputType = MetaValueInputType.DataKonfig;
            }

            return (result.Result == YesNoCancelDialogResult.Yes);
        }

        private void CloseFlyout_Button_Click(object sender, RoutedEventArgs e)
        {
            RaiseCloseRequest();
        }

        private void RadioButton_Checked(object sender, RoutedEventArgs e)
        {
            if (sender is not FrameworkElement ele) return;
            // Each radio button's Tag must hold a MetaValueInputType value; a button without one
            // is ignored.
            if (ele.Tag is not MetaValueInputType type) return;
            this.MetaValueInputType = type;
        }

        private void CheckPlausibility()
        {
            // Example: with DataKonfig input, or with the check turned off, the value is never
            // flagged, whatever text FixedValue holds. Only fixed-value input with checking on
            // consults HasDKValueCorrectFormat.
            if (this.MetaValueInputType != MetaValueInputType.FixValue || !this.CheckValuePlausibility)
            {
                this.IsValueImplausible = false;
            }
            else
            {
                var value = this.FixedValue;
                this.IsValueImplausible = !modValuePlausibility.HasDKValueCorrectFormat(this.DataKonfigValueType, value);
            }
        }
    }
}
