/*
 * Holds the editor's page-search state and broadcasts it on the shared messenger. That state is
 * the active flag, the filter text, the match flags and which item types to search. The public
 * methods and both message handlers end in SendUpdateMessage, which packs the current state into
 * an EditorPageSearchUpdateMessage. Other components can start or stop a search by sending
 * Activate or Deactivate page-search messages, without holding a reference to this service. The
 * batch setters assign several properties, then send one update from their finally block.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models.Search;
using SiMon_Common.Enums;
using SiMon_Common.Models;

namespace PelroVan.WPF.MacroEditorV2.Services
{
    public partial class EditorSearchStatusService : ObservableRecipient, IEditorSearchStatusService,
        IRecipient<ActivatePageSearchMessage>,
        IRecipient<DeactivatePageSearchMessage>
    {
        private readonly InstanceSettings _InstanceSettings;
        private readonly IMessenger _Messenger;

        [ObservableProperty] private bool _IsPageSearchActive;
        [ObservableProperty] private string _PageSearchFilterString = string.Empty;

        [ObservableProperty] private bool _IsCaseSensitive;
        [ObservableProperty] private bool _IsRegex;
        [ObservableProperty] private bool _OnlyIdentifiers;
        /// <summary>
        /// The three item-type filters start enabled and the match flags start disabled, which are
        /// the values RestoreDefaults puts back.
        /// </summary>
        [ObservableProperty] private bool _SearchDatakonfigs = true;
        [ObservableProperty] private bool _SearchMacros = true;
        [ObservableProperty] private bool _SearchAnnotations = true;

        private bool _NotificationsDisabled = false;

        public EditorSearchStatusService(InstanceSettings instanceSettings, IMessenger messenger) : base(messenger)
        {
            _InstanceSettings = instanceSettings;
            _Messenger = messenger;
            // Activating the ObservableRecipient registers both Receive handlers with the
            // messenger given to the base constructor. Without it, neither message would be
            // delivered.
            IsActive = true;
        }

        public void ActivateSearch()
        {
            IsPageSearchActive = true;
            SendUpdateMessage();
        }

        public void DeactivateSearch()
        {
            IsPageSearchActive = false;
            SendUpdateMessage();
        }

        public PageSearchOptions GetOptions()
        {
            // Copies the seven user-facing settings. ShowRestrictedPages is not stored but derived
            // from the instance settings on every call.
            var options = new PageSearchOptions();
            options.CaseSensitive = IsCaseSensitive;
            options.OnlyIdentifiers = OnlyIdentifiers;
            options.SearchAnnotations = SearchAnnotations;
            options.SearchDatakonfigs = SearchDatakonfigs;
            options.SearchMacros = SearchMacros;
            options.SearchString = PageSearchFilterString;
            options.SearchStringIsRegex = IsRegex;

            //VB legacy behaviour, search all pages during development
            options.ShowRestrictedPages = _InstanceSettings.DevOpsType is DevOpsType.Local;

            return options;
        }

        /// <summary>
        /// Resets search filters to default settings
        /// </summary>
        public void RestoreDefaults()
        {
            PageSearchFilterString = string.Empty;
            // Sends two update messages. The first comes from ResetSettingFlags with the filter
            // text already empty. The second comes from SetItemTypes with all three item types
            // switched on.
            ResetSettingFlags();
            SetItemTypes(true);
        }

        /// <summary>
        /// Resets flags to off
        /// </summary>
        public void ResetSettingFlags()
        {
            // The finally block clears the flag and still sends an update if a setter throws, so
            // listeners receive whatever state resulted.
            try
            {
                _NotificationsDisabled = true;
                IsCaseSensitive = false;
                OnlyIdentifiers = false;
                IsRegex = false;
            }
            finally
            {
                _NotificationsDisabled = false;
                SendUpdateMessage();
            }
        }

        /// <summary>
        /// Sets options to search in selected item types
        /// </summary>
        /// <param name="selected"></param>
        public void SetItemTypes(bool selected)
        {
            try
            {
                _NotificationsDisabled = true;
                SearchMacros = selected;
                SearchDatakonfigs = selected;
                SearchAnnotations = selected;
            }
            finally
            {
                _NotificationsDisabled = false;
                SendUpdateMessage();
            }
        }

        public void Receive(ActivatePageSearchMessage message)
        {
            // Options are copied before activation, so the update sent by ActivateSearch already
            // carries the new filter. SetOptions itself sends nothing.
            SetOptions(message.Options);

            ActivateSearch();
        }

        public void Receive(DeactivatePageSearchMessage message)
        {
            // ResetFlags clears only case sensitivity, identifier-only and regex, while filter
            // text and item types are kept. With ResetFlags set, two updates go out, and the
            // second reports the search as inactive.
            if (message.ResetFlags)
                ResetSettingFlags();

            DeactivateSearch();
        }

        private void SetOptions(PageSearchOptions options)
        {
            IsCaseSensitive = options.CaseSensitive;
            OnlyIdentifiers = options.OnlyIdentifiers;
            SearchAnnotations = options.SearchAnnotations;
            SearchDatakonfigs = options.SearchDatakonfigs;
            SearchMacros = options.SearchMacros;
            PageSearchFilterString = options.SearchString;
            IsRegex = options.SearchStringIsRegex;
        }

        private void EditorPageSearchService_PropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (_NotificationsDisabled) return;
            SendUpdateMessage();
        }

        private void SendUpdateMessage()
        {
            var isSearchActive = IsPageSearchActive;
            var options = GetOptions();
            _Messenger.Send(new EditorPageSearchUpdateMessage(isSearchActive, options));

            OnPropertyChanged(nameof(SendUpdateMessage));
        }
    }
}
