/*
 * Backs a dialog for changing the value of one data configuration entry. The constructor seeds the
 * old, new and preview values from the entry's last value and runs a format check. It turns the
 * preview on only for numeric entries, then listens to its own property changes so that edits
 * re-run the check and refresh the preview. Saving pushes the value through the message service
 * and then announces the result on the internal messenger.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Messages;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System.ComponentModel;
using System.Globalization;

namespace RenreNo.WPF.ViewModels
{
    public partial class ChangeDataKonfigValueViewModel : DevOpsViewModelCacheBase
    {
        private readonly IMessenger _InternalMessenger;
        /// <summary>
        /// Cached type of the entry, which the plausibility check uses to validate the format of
        /// the new value.
        /// </summary>
        private readonly clsDataKonfig.DataKonfigTyp _DKValueType;


        [ObservableProperty]
        private string _NewValue = "";

        [ObservableProperty]
        private bool _PushImmediately = true;

        [ObservableProperty]
        private bool _CheckValuePlausibility = true;

        [ObservableProperty]
        private bool _IsValueImplausible = false;

        [ObservableProperty]
        private bool _ShowResultValuePreview = false;

        [ObservableProperty]
        private string _ResultPreview = "";


        public ChangeDataKonfigValueViewModel(DevOpsCache cache, clsDataKonfig datakonfig, IMessageService messageService, ILogger logger, IMessenger internalMessenger) : base(cache, messageService, logger)
        {
            _InternalMessenger = internalMessenger;
            DataKonfig = datakonfig;
            _DKValueType = datakonfig.valuetyp;
            var value = datakonfig.LastValue;
            // All three values start equal to the last value, and the preview shows this raw text
            // until the first edit. The change handler is attached only later, so this assignment
            // triggers no check, which is why CheckPlausibility is called explicitly below.
            OldValue = NewValue = ResultPreview = value;

            // The culture name is exposed so the user can see which culture the preview parser
            // follows.
            var culture = CultureInfo.CurrentCulture;
            CultureName = culture.Name;

            CheckPlausibility();

            if (datakonfig.valuetyp == clsDataKonfig.DataKonfigTyp._Numeric)
            {
                ShowResultValuePreview = true;
            }

            this.PropertyChanged += ChangeDataKonfigValueViewModel_PropertyChanged;
        }

        private void ChangeDataKonfigValueViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(NewValue):
                    // The value is re-validated only while checking is enabled; otherwise
                    // IsValueImplausible keeps its last value.
                    if (CheckValuePlausibility) CheckPlausibility();
                    if (ShowResultValuePreview)
                    {
                        ResultPreview = ParseStringToWebsocketDoubleString(NewValue);

                    }
                    break;
                case nameof(CheckValuePlausibility):
                    if (CheckValuePlausibility)
                    {
                        CheckPlausibility();
                    }
                    else
                    {
                        IsValueImplausible = true;
                    }
                    break;
            }
        }

        /// <summary>
        /// Builds the preview text. Blank input gives an empty preview, text that cannot be parsed
        /// gives a fixed message, and a parsed number is formatted with ToWebsocketString.
        /// </summary>
        private string ParseStringToWebsocketDoubleString(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return "";
            }

            // Parsing uses the current culture and allows group separators. In de-DE "1,5" parses
            // as 1.5, while in en-US it parses as 15.
            if (!double.TryParse(value, out var val))
            {
                return "Unable to parse";
            }

            return val.ToWebsocketString();
        }

        public IAsyncRelayCommand SaveChangesCommand => new AsyncRelayCommand(SaveChanges, () => true);

        public clsDataKonfig DataKonfig { get; }

        public string OldValue { get; }
        public string CultureName { get; }

        private async Task SaveChanges()
        {
            // The values are captured before the await, so edits made while the push is running do
            // not change what this save sends or reports.
            var dk = DataKonfig;
            var value = NewValue;
            var pushImmediately = PushImmediately;

            if (value == null) return;

            // The single entry is wrapped in a list so it fits the same push message and result
            // types that the multi-entry dialog uses.
            var dks = new List<clsDataKonfig> { dk };
            // The push is awaited before the result message is built, so if it throws, no result
            // is announced.
            await MessageService.SendPushDataKonfigValueMessage(dks, value, pushImmediately);
            var result = new OpenChangeDataKonfigValueWindowMessageResult(dks, value, pushImmediately);
            var message = new OpenChangeDataKonfigValueWindowResultReadyMessage(result);
            _InternalMessenger.Send(message);
        }

        private void CheckPlausibility()
        {
            var value = NewValue;
            // Flags the value as implausible when its format does not match the entry's type.
            IsValueImplausible = !_DKValueType.HasDKValueCorrectFormat(value);
        }
    }
}
