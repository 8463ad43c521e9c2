/*
 * Edits application settings for a settings screen, writes each change to local storage and copies
 * it into the static AppSettings. Each settings property's backing field starts from AppSettings,
 * and every setter goes through SetProperty. The PropertyChanged notifications that follow feed
 * SettingsViewModel_PropertyChanged, which dispatches on the property name. LoadAppSettings
 * re-reads the stored values into the properties while the _CurrentlyLoading flag mutes that
 * handler. A separate detail flyout shows a help text for a property name, looked up in a static
 * dictionary filled once by the static constructor.
 */
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System.ComponentModel;
using System.Diagnostics;

namespace RenreNo.WPF.ViewModels
{
    /// <summary>
    /// Adds to the inherited cache view model a two-way bridge between bound settings properties
    /// and persisted settings, plus a help flyout. The persisting side lives only in the
    /// PropertyChanged handler, so a new setting needs a field, a property, a switch case, a line
    /// in LoadAppSettings and, optionally, a help text.
    /// </summary>
    public class SettingsViewModel : DevOpsViewModelCacheBase
    {
        /// <summary>
        /// Maps a property name, taken from nameof, to its help text. It is shared by all instances
        /// and filled once in the static constructor. Nothing writes to it afterwards, so lookups
        /// from any instance see the same content.
        /// </summary>
        private static readonly Dictionary<string, string> _DetailMessages;
        /// <summary>
        /// Storage backend for persisting each changed setting; the same instance is handed to
        /// Bootstrapper.LoadDialogAppSettings when settings are reloaded.
        /// </summary>
        private readonly ILocalStorageService _LocalStorageService;

        private bool _IsFlyoutOpen;

        /// <summary>
        /// Runs once, before the type is first used, so every instance finds _DetailMessages
        /// already populated when OpenDetailFlyout looks up a key.
        /// </summary>
        static SettingsViewModel()
        {
            _DetailMessages = new();
            FillDetailMessages();
        }

        /// <summary>
        /// The cache, message service and logger go to the base class; only the storage service is
        /// kept here, and the handler subscription makes every later property change on this
        /// instance a candidate for persistence.
        /// </summary>
        public SettingsViewModel(DevOpsCache cache, ILogger logger, ILocalStorageService localStorageService,
                                 IMessageService messageService) : base(cache, messageService, logger)
        {
            _LocalStorageService = localStorageService;
            // This subscription is made after the field initializers have run. The initial copies
            // from AppSettings therefore never pass through the handler and are not written back
            // to storage.
            PropertyChanged += SettingsViewModel_PropertyChanged;
        }

        /// <summary>
        /// While true, PropertyChanged events are ignored. LoadAppSettings sets it around its bulk
        /// assignments so that values just read from AppSettings are not immediately stored again.
        /// </summary>
        private bool _CurrentlyLoading = false;

        #region Event Handlers

        /// <summary>
        /// Persists one changed setting, keyed by the property name in the event. Every case
        /// follows the same order: write to local storage first, then update the static
        /// AppSettings, then trace the new value. If the storage call throws, AppSettings keeps its
        /// old value, and the exception surfaces from the property setter that raised the event.
        /// </summary>
        private void SettingsViewModel_PropertyChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // The guard comes before any storage call, so during LoadAppSettings no case runs at
            // all.
            if (_CurrentlyLoading) return;

            // Names without a case, such as IsFlyoutOpen, DetailPropertyName and
            // DetailPropertyDescription, match nothing and cause no storage write.
            switch (e.PropertyName)
            {
                // Plain boolean options are stored under the AppSettings member name from nameof.
                // The key therefore follows the AppSettings member, not this view model's property
                // name.
                case nameof(IgnoreBC35000CompilerError):
                    _LocalStorageService.StoreBoolSetting(nameof(AppSettings.IgnoreBC3500CompilerError), IgnoreBC35000CompilerError);
                    AppSettings.IgnoreBC3500CompilerError = IgnoreBC35000CompilerError;
                    Trace.TraceInformation($"{nameof(IgnoreBC35000CompilerError)} is now {IgnoreBC35000CompilerError}");

                    break;
                case nameof(AlwaysShowFullDataKonfigInfo):
                    _LocalStorageService.StoreBoolSetting(nameof(AppSettings.AlwaysShowFullDataKonfigInfo), AlwaysShowFullDataKonfigInfo);
                    AppSettings.AlwaysShowFullDataKonfigInfo = AlwaysShowFullDataKonfigInfo;
                    Trace.TraceInformation($"{nameof(AlwaysShowFullDataKonfigInfo)} is now {AlwaysShowFullDataKonfigInfo}");

                    break;

                // The timeout values go through a dedicated StoreTimeoutSetting call rather than
                // the bool store. The key is again the AppSettings member name, and the int is
                // passed through unchanged.
                case nameof(TimeoutWaitingForReload):
                    _LocalStorageService.StoreTimeoutSetting(nameof(AppSettings.TimeoutWaitingForReload), TimeoutWaitingForReload);
                    AppSettings.TimeoutWaitingForReload = TimeoutWaitingForReload;
                    Trace.TraceInformation($"{nameof(TimeoutWaitingForReload)} is now {TimeoutWaitingForReload}");
                    break;
                case nameof(TimeoutTransferringData):
                    _LocalStorageService.StoreTimeoutSetting(nameof(AppSettings.TimeoutTransferringData), TimeoutTransferringData);
                    AppSettings.TimeoutTransferringData = TimeoutTransferringData;
                    Trace.TraceInformation($"{nameof(TimeoutTransferringData)} is now {TimeoutTransferringData}");
                    break;
                case nameof(TimeoutFetchingInitialData):
                    _LocalStorageService.StoreTimeoutSetting(nameof(AppSettings.TimeoutFetchingInitialData), TimeoutFetchingInitialData);
                    AppSettings.TimeoutFetchingInitialData = TimeoutFetchingInitialData;
                    Trace.TraceInformation($"{nameof(TimeoutFetchingInitialData)} is now {TimeoutFetchingInitialData}");
                    break;

                // Confirmation-dialog flags are stored under fixed string keys rather than nameof
                // keys. Renaming a property here leaves the stored key unchanged, but changing one
                // of these literals moves the setting to a different key.
                case nameof(HideCollectionItemDeletionConfirmation):
                    _LocalStorageService.StoreDialogConfirmationSetting("remove_selected_collection_item", HideCollectionItemDeletionConfirmation);
                    AppSettings.HideCollectionItemDeletionConfirmation = HideCollectionItemDeletionConfirmation;
                    Trace.TraceInformation($"{nameof(HideCollectionItemDeletionConfirmation)} is now {HideCollectionItemDeletionConfirmation}");
                    break;
                case nameof(HideHasUnsavedChangesConfirmation):
                    _LocalStorageService.StoreDialogConfirmationSetting("unsaved_changes", HideHasUnsavedChangesConfirmation);
                    AppSettings.HideHasUnsavedChangesConfirmation = HideHasUnsavedChangesConfirmation;
                    Trace.TraceInformation($"{nameof(HideHasUnsavedChangesConfirmation)} is now {HideHasUnsavedChangesConfirmation}");
                    break;
                case nameof(HideApplyPackageChangesToFullCodeConfirmation):
                    _LocalStorageService.StoreDialogConfirmationSetting("apply_package_changes_to_full_code", HideApplyPackageChangesToFullCodeConfirmation);
                    AppSettings.HideApplyPackageChangesToFullCodeConfirmation = HideApplyPackageChangesToFullCodeConfirmation;
                    Trace.TraceInformation($"{nameof(HideApplyPackageChangesToFullCodeConfirmation)} is now {HideApplyPackageChangesToFullCodeConfirmation}");

                    break;
                case nameof(HideHasUntransferredChangesConfirmation):
                    _LocalStorageService.StoreDialogConfirmationSetting("untransferred_changes", HideHasUntransferredChangesConfirmation);
                    AppSettings.HideHasUntransferredChangesConfirmation = HideHasUntransferredChangesConfirmation;
                    Trace.TraceInformation($"{nameof(HideHasUntransferredChangesConfirmation)} is now {HideHasUntransferredChangesConfirmation}");
                    break;
                case nameof(HideLogoutConfirmation):
                    _LocalStorageService.StoreDialogConfirmationSetting("sign_out", HideLogoutConfirmation);
                    AppSettings.HideLogoutConfirmation = HideLogoutConfirmation;
                    Trace.TraceInformation($"{nameof(HideLogoutConfirmation)} is now {HideLogoutConfirmation}");
                    break;
                case nameof(HideMacroEditorConnectionDeletionConfirmation):
                    _LocalStorageService.StoreDialogConfirmationSetting("macroeditor_remove_existing_connection", HideMacroEditorConnectionDeletionConfirmation);
                    AppSettings.HideMacroEditorConnectionDeletionConfirmation = HideMacroEditorConnectionDeletionConfirmation;
                    Trace.TraceInformation($"{nameof(HideMacroEditorConnectionDeletionConfirmation)} is now {HideMacroEditorConnectionDeletionConfirmation}");
                    break;
                case nameof(HideMacroEditorItemDeletionConfirmation):
                    _LocalStorageService.StoreDialogConfirmationSetting("macroeditor_remove_items_and_connections_confirmation", HideMacroEditorItemDeletionConfirmation);
                    AppSettings.HideMacroEditorItemDeletionConfirmation = HideMacroEditorItemDeletionConfirmation;
                    Trace.TraceInformation($"{nameof(HideMacroEditorItemDeletionConfirmation)} is now {HideMacroEditorItemDeletionConfirmation}");
                    break;
                case nameof(HideMetaGenDeletionConfirmation):
                    _LocalStorageService.StoreDialogConfirmationSetting("metagen_remove_entries_confirmation", HideMetaGenDeletionConfirmation);
                    AppSettings.HideMetaGenDeletionConfirmation = HideMetaGenDeletionConfirmation;
                    Trace.TraceInformation($"{nameof(HideMetaGenDeletionConfirmation)} is now {HideMetaGenDeletionConfirmation}");
                    break;
                case nameof(HidePushPrevDKValueConfirmation):
                    _LocalStorageService.StoreDialogConfirmationSetting("push_prev_value_immediately", HidePushPrevDKValueConfirmation);
                    AppSettings.HidePushPrevDKValueConfirmation = HidePushPrevDKValueConfirmation;
                    Trace.TraceInformation($"{nameof(HidePushPrevDKValueConfirmation)} is now {HidePushPrevDKValueConfirmation}");
                    break;
                case nameof(HidePushMultiplePrevDKValuesConfirmation):
                    _LocalStorageService.StoreDialogConfirmationSetting("push_multiple_prev_values_immediately", HidePushMultiplePrevDKValuesConfirmation);
                    AppSettings.HidePushMultiplePrevDKValuesConfirmation = HidePushMultiplePrevDKValuesConfirmation;
                    Trace.TraceInformation($"{nameof(HidePushMultiplePrevDKValuesConfirmation)} is now {HidePushMultiplePrevDKValuesConfirmation}");
                    break;
                case nameof(HideReloadHostConfirmation):
                    _LocalStorageService.StoreDialogConfirmationSetting("reload_remote_host", HideReloadHostConfirmation);
                    AppSettings.HideReloadHostConfirmation = HideReloadHostConfirmation;
                    Trace.TraceInformation($"{nameof(HideReloadHostConfirmation)} is now {HideReloadHostConfirmation}");
                    break;
                case nameof(HideSaveAllUnsavedChangesConfirmation):
                    _LocalStorageService.StoreDialogConfirmationSetting("save_all_unsaved_changes", HideSaveAllUnsavedChangesConfirmation);
                    AppSettings.HideSaveAllUnsavedChangesConfirmation = HideSaveAllUnsavedChangesConfirmation;
                    Trace.TraceInformation($"{nameof(HideSaveAllUnsavedChangesConfirmation)} is now {HideSaveAllUnsavedChangesConfirmation}");
                    break;
                case nameof(HideTransferToHostWhenSavingConfirmation):
                    _LocalStorageService.StoreDialogConfirmationSetting("transfer_data_when_saving", HideTransferToHostWhenSavingConfirmation);
                    AppSettings.HideTransferToHostWhenSavingConfirmation = HideTransferToHostWhenSavingConfirmation;
                    Trace.TraceInformation($"{nameof(HideTransferToHostWhenSavingConfirmation)} is now {HideTransferToHostWhenSavingConfirmation}");
                    break;
            }
        }

        #endregion

        #region Commands

        /// <summary>
        /// Builds a new command object each time the property is read. Its can-execute delegate
        /// always returns true, so binding can trigger a reload at any time.
        /// </summary>
        public IAsyncRelayCommand LoadAppSettingsCommand => new AsyncRelayCommand(LoadAppSettings, () => true);

        /// <summary>
        /// Reloads persisted values and pushes them into the bound properties. The loading flag is
        /// raised first so that each assignment notifies the view without re-storing the value, and
        /// the finally block lowers it again even when loading throws.
        /// </summary>
        private async Task LoadAppSettings()
        {
            try
            {
                _CurrentlyLoading = true;
                // Awaited before any copy, so the assignments below read AppSettings only after
                // this call has completed. If it throws, the properties keep their previous
                // values.
                await Bootstrapper.LoadDialogAppSettings(_LocalStorageService);

                // Each assignment goes through the public setter, so the view is refreshed.
                // Because _CurrentlyLoading is true at this point, the handler returns immediately
                // and nothing is written to storage.
                IgnoreBC35000CompilerError = AppSettings.IgnoreBC3500CompilerError;
                AlwaysShowFullDataKonfigInfo = AppSettings.AlwaysShowFullDataKonfigInfo;

                // The timeouts are copied as plain ints; no range check happens here or in the
                // setters.
                TimeoutWaitingForReload = AppSettings.TimeoutWaitingForReload;
                TimeoutTransferringData = AppSettings.TimeoutTransferringData;
                TimeoutFetchingInitialData = AppSettings.TimeoutFetchingInitialData;

                // The confirmation flags are copied in a different order from the switch cases.
                // Order does not matter, because each assignment is independent while the handler
                // is muted.
                HideHasUntransferredChangesConfirmation = AppSettings.HideHasUntransferredChangesConfirmation;
                HideHasUnsavedChangesConfirmation = AppSettings.HideHasUnsavedChangesConfirmation;
                HideReloadHostConfirmation = AppSettings.HideReloadHostConfirmation;
                HideLogoutConfirmation = AppSettings.HideLogoutConfirmation;
                HideCollectionItemDeletionConfirmation = AppSettings.HideCollectionItemDeletionConfirmation;
                HidePushPrevDKValueConfirmation = AppSettings.HidePushPrevDKValueConfirmation;
                HidePushMultiplePrevDKValuesConfirmation = AppSettings.HidePushMultiplePrevDKValuesConfirmation;
                HideMetaGenDeletionConfirmation = AppSettings.HideMetaGenDeletionConfirmation;
                HideMacroEditorItemDeletionConfirmation = AppSettings.HideMacroEditorItemDeletionConfirmation;
                HideMacroEditorConnectionDeletionConfirmation = AppSettings.HideMacroEditorConnectionDeletionConfirmation;
                HideSaveAllUnsavedChangesConfirmation = AppSettings.HideSaveAllUnsavedChangesConfirmation;

                HideTransferToHostWhenSavingConfirmation = AppSettings.HideTransferToHostWhenSavingConfirmation;
            }
            finally
            {
                // Reset in finally. Otherwise one failed load would leave the flag set, and every
                // later user change would silently skip persistence.
                _CurrentlyLoading = false;
            }
        }
        #endregion

        #region Properties

        /// <summary>
        /// Field initializers snapshot the static AppSettings at construction time. A view model
        /// created before settings are loaded starts with whatever AppSettings held then, until
        /// LoadAppSettings runs.
        /// </summary>
        private bool _IgnoreBC35000CompilerError = AppSettings.IgnoreBC3500CompilerError;
        private bool _AlwaysShowFullDataKonfigInfo = AppSettings.AlwaysShowFullDataKonfigInfo;

        /// <summary>
        /// Backs the toggle for the BC35000 option. The handler stores it under the AppSettings
        /// member name IgnoreBC3500CompilerError.
        /// </summary>
        public bool IgnoreBC35000CompilerError
        {
            get => _IgnoreBC35000CompilerError;
            set => SetProperty(ref _IgnoreBC35000CompilerError, value);
        }

        public bool AlwaysShowFullDataKonfigInfo
        {
            get => _AlwaysShowFullDataKonfigInfo;
            set => SetProperty(ref _AlwaysShowFullDataKonfigInfo, value);
        }


        /// <summary>
        /// The timeout fields are initialised from AppSettings in the same way as the boolean
        /// fields.
        /// </summary>
        private int _TimeoutWaitingForReload = AppSettings.TimeoutWaitingForReload;
        private int _TimeoutTransferringData = AppSettings.TimeoutTransferringData;
        private int _TimeoutFetchingInitialData = AppSettings.TimeoutFetchingInitialData;

        /// <summary>
        /// The help text describes this value in seconds; the property itself carries only the int
        /// from AppSettings or from the view.
        /// </summary>
        public int TimeoutWaitingForReload
        {
            get => _TimeoutWaitingForReload;
            set => SetProperty(ref _TimeoutWaitingForReload, value);
        }

        public int TimeoutTransferringData
        {
            get => _TimeoutTransferringData;
            set => SetProperty(ref _TimeoutTransferringData, value);
        }

        public int TimeoutFetchingInitialData
        {
            get => _TimeoutFetchingInitialData;
            set => SetProperty(ref _TimeoutFetchingInitialData, value);
        }

        /// <summary>
        /// Every confirmation flag's backing field starts from its AppSettings counterpart. A true
        /// value corresponds to a dialog described as hidden in the help texts.
        /// </summary>
        private bool _HideHasUntransferredChangesConfirmation = AppSettings.HideHasUntransferredChangesConfirmation;
        private bool _HideHasUnsavedChangesConfirmation = AppSettings.HideHasUnsavedChangesConfirmation;
        private bool _HideApplyPackageChangesToFullCodeConfirmation = AppSettings.HideApplyPackageChangesToFullCodeConfirmation;
        private bool _HideReloadHostConfirmation = AppSettings.HideReloadHostConfirmation;
        private bool _HideLogoutConfirmation = AppSettings.HideLogoutConfirmation;
        private bool _HideCollectionItemDeletionConfirmation = AppSettings.HideCollectionItemDeletionConfirmation;
        private bool _HidePushPrevDKValueConfirmation = AppSettings.HidePushPrevDKValueConfirmation;
        private bool _HidePushMultiplePrevDKValuesConfirmation = AppSettings.HidePushMultiplePrevDKValuesConfirmation;
        private bool _HideMetaGenDeletionConfirmation = AppSettings.HideMetaGenDeletionConfirmation;
        private bool _HideMacroEditorItemDeletionConfirmation = AppSettings.HideMacroEditorItemDeletionConfirmation;
        private bool _HideMacroEditorConnectionDeletionConfirmation = AppSettings.HideMacroEditorConnectionDeletionConfirmation;
        private bool _HideSaveAllUnsavedChangesConfirmation = AppSettings.HideSaveAllUnsavedChangesConfirmation;

        private bool _HideTransferToHostWhenSavingConfirmation = AppSettings.HideTransferToHostWhenSavingConfirmation;

        /// <summary>
        /// This property and the ones after it are plain SetProperty wrappers. The storage key for
        /// each one is chosen only in the matching switch case of the PropertyChanged handler.
        /// </summary>
        public bool HideHasUntransferredChangesConfirmation
        {
            get => _HideHasUntransferredChangesConfirmation;
            set => SetProperty(ref _HideHasUntransferredChangesConfirmation, value);
        }

        public bool HideHasUnsavedChangesConfirmation
        {
            get => _HideHasUnsavedChangesConfirmation;
            set => SetProperty(ref _HideHasUnsavedChangesConfirmation, value);
        }

        public bool HideApplyPackageChangesToFullCodeConfirmation
        {
            get => _HideApplyPackageChangesToFullCodeConfirmation;
            set => SetProperty(ref _HideApplyPackageChangesToFullCodeConfirmation, value);
        }

        public bool HideReloadHostConfirmation
        {
            get => _HideReloadHostConfirmation;
            set => SetProperty(ref _HideReloadHostConfirmation, value);
        }

        public bool HideLogoutConfirmation
        {
            get => _HideLogoutConfirmation;
            set => SetProperty(ref _HideLogoutConfirmation, value);
        }

        public bool HideCollectionItemDeletionConfirmation
        {
            get => _HideCollectionItemDeletionConfirmation;
            set => SetProperty(ref _HideCollectionItemDeletionConfirmation, value);
        }

        public bool HidePushPrevDKValueConfirmation
        {
            get => _HidePushPrevDKValueConfirmation;
            set => SetProperty(ref _HidePushPrevDKValueConfirmation, value);
        }

        public bool HidePushMultiplePrevDKValuesConfirmation
        {
            get => _HidePushMultiplePrevDKValuesConfirmation;
            set => SetProperty(ref _HidePushMultiplePrevDKValuesConfirmation, value);
        }

        public bool HideMetaGenDeletionConfirmation
        {
            get => _HideMetaGenDeletionConfirmation;
            set => SetProperty(ref _HideMetaGenDeletionConfirmation, value);
        }

        public bool HideMacroEditorItemDeletionConfirmation
        {
            get => _HideMacroEditorItemDeletionConfirmation;
            set => SetProperty(ref _HideMacroEditorItemDeletionConfirmation, value);
        }

        public bool HideMacroEditorConnectionDeletionConfirmation
        {
            get => _HideMacroEditorConnectionDeletionConfirmation;
            set => SetProperty(ref _HideMacroEditorConnectionDeletionConfirmation, value);
        }

        public bool HideSaveAllUnsavedChangesConfirmation
        {
            get => _HideSaveAllUnsavedChangesConfirmation;
            set => SetProperty(ref _HideSaveAllUnsavedChangesConfirmation, value);
        }

        public bool HideTransferToHostWhenSavingConfirmation
        {
            get => _HideTransferToHostWhenSavingConfirmation;
            set => SetProperty(ref _HideTransferToHostWhenSavingConfirmation, value);
        }
        #endregion

        #region Detail Flyout


        /// <summary>
        /// The string parameter comes from the binding and is the property name to explain. A null
        /// or blank value leaves the flyout closed. The property creates a new command object on
        /// every read.
        /// </summary>
        public IAsyncRelayCommand OpenDetailFlyoutCommand => new AsyncRelayCommand<string>((string item) => OpenDetailFlyout(item), _ => true);
        /// <summary>
        /// Wraps the synchronous close logic in an async command so it fits the same command type
        /// as the open command.
        /// </summary>
        public IAsyncRelayCommand CloseDetailFlyoutCommand => new AsyncRelayCommand(CloseDetailFlyout, () => true);


        /// <summary>
        /// Bound open state of the flyout. The open and close methods set it directly, and a change
        /// here goes through the PropertyChanged handler without matching any case.
        /// </summary>
        public bool IsFlyoutOpen
        {
            get => _IsFlyoutOpen;
            set => SetProperty(ref _IsFlyoutOpen, value);
        }

        /// <summary>
        /// Starts as an empty string, and CloseDetailFlyout resets it to an empty string, so the
        /// flyout shows no title while closed.
        /// </summary>
        private string _DetailPropertyName = "";
        public string DetailPropertyName
        {
            get => _DetailPropertyName;
            set => SetProperty(ref _DetailPropertyName, value);
        }

        /// <summary>
        /// Holds the looked-up help text, or the fallback "No description", while the flyout is
        /// open.
        /// </summary>
        private string _DetailPropertyDescription = "";
        public string DetailPropertyDescription
        {
            get => _DetailPropertyDescription;
            set => SetProperty(ref _DetailPropertyDescription, value);
        }

        /// <summary>
        /// Shows help for one property. The flyout is closed and cleared first, then refilled and
        /// reopened. For example, "HideLogoutConfirmation" yields its logout help text, while an
        /// unknown key like "Foo" yields "No description".
        /// </summary>
        private async Task OpenDetailFlyout(string item)
        {
            // Closing first clears any previous name and text. A second open request therefore
            // replaces the old content instead of mixing with it, and also causes a
            // closed-then-open change that the view can observe.
            await CloseDetailFlyout();
            // The check comes after the close, so a blank request still clears and closes any open
            // flyout.
            if (string.IsNullOrWhiteSpace(item)) return;

            DetailPropertyName = item;
            // The null check on message covers a null value stored in the dictionary.
            // AddDetailMessage only ever passes literal texts, so the fallback in practice covers
            // only missing keys.
            DetailPropertyDescription = _DetailMessages.TryGetValue(item, out var message) && message is not null ? message : "No description";

            // The flyout is opened last, after both texts are set, so the view never shows the
            // flyout with stale or empty content.
            IsFlyoutOpen = true;
        }

        /// <summary>
        /// Hides the flyout and blanks both texts. The work is synchronous; the awaited completed
        /// task only satisfies the async signature used by the command and by OpenDetailFlyout.
        /// </summary>
        private async Task CloseDetailFlyout()
        {
            IsFlyoutOpen = false;
            DetailPropertyName = "";
            DetailPropertyDescription = "";

            await Task.CompletedTask;
        }


        /// <summary>
        /// Registers one help text per settings property, keyed by nameof so that renaming a
        /// property keeps its lookup in step. Only these keys can produce a text other than "No
        /// description" in OpenDetailFlyout.
        /// </summary>
        private static void FillDetailMessages()
        {
            AddDetailMessage(nameof(AlwaysShowFullDataKonfigInfo), "Always displays all property fields when looking at datakonfigs.");
            AddDetailMessage(nameof(IgnoreBC35000CompilerError), "When testing macros and macro templates, ignores BC35000 compiler errors that are due to visual basic incompatibilities.");

            // The help texts for the three timeouts are the only place where a unit (seconds) is
            // attached to these values.
            AddDetailMessage(nameof(TimeoutWaitingForReload), "The time in seconds that is awaited before cancelling the host reloading process.");
            AddDetailMessage(nameof(TimeoutTransferringData), "The time in seconds that is awaited before cancelling data transferring process.");
            AddDetailMessage(nameof(TimeoutFetchingInitialData), "The time in seconds that is awaited before cancelling the host data fetch request.");

            // Each confirmation flag gets a help text, including
            // HideApplyPackageChangesToFullCodeConfirmation.
            AddDetailMessage(nameof(HideCollectionItemDeletionConfirmation), "Hides confirmation dialog when trying to delete a collection item (e.g. a xaml schema).");
            AddDetailMessage(nameof(HideApplyPackageChangesToFullCodeConfirmation), "Hides confirmation dialog when switching from package common macro code to another page after making changes.");
            AddDetailMessage(nameof(HideHasUnsavedChangesConfirmation), "Hides confirmation dialog when closing DevOps that there are unsaved changes.");
            AddDetailMessage(nameof(HideHasUntransferredChangesConfirmation), "Hides confirmation dialog when closing DevOps that there are local changes that have not been transferred to the remote host.");
            AddDetailMessage(nameof(HideLogoutConfirmation), "Hides confirmation dialog when trying to logout.");
            AddDetailMessage(nameof(HideMacroEditorConnectionDeletionConfirmation), "Hides confirmation dialog in macro editor that a connection will be deleted when setting the source for an input from datakonfig to fixed value.");
            AddDetailMessage(nameof(HideMacroEditorItemDeletionConfirmation), "Hides confirmation dialog in macro editor when trying to delete items on the workspace.");
            AddDetailMessage(nameof(HideMetaGenDeletionConfirmation), "Hides confirmation dialog in the meta-data generator control when trying to remove inputs/outputs.");
            AddDetailMessage(nameof(HidePushMultiplePrevDKValuesConfirmation), "Hides confirmation dialog that multiple previous datakonfig-values will be pushed immediately.");
            AddDetailMessage(nameof(HidePushPrevDKValueConfirmation), "Hides confirmation dialog that a single previous datakonfig-value will be pushed immediately.");
            AddDetailMessage(nameof(HideReloadHostConfirmation), "Hides confirmation dialog when trying to reload the remote host.");
            AddDetailMessage(nameof(HideSaveAllUnsavedChangesConfirmation), "Hides confirmation dialog asking if all unsaved changes should be saved if changes are looked up.");
            AddDetailMessage(nameof(HideTransferToHostWhenSavingConfirmation), "Hides confirmation dialog asking if saving should directly transfer data to host.");
        }

        /// <summary>
        /// TryAdd keeps the first text for a key and silently ignores a later duplicate, so adding
        /// the same property name twice does not throw during static initialisation.
        /// </summary>
        private static void AddDetailMessage(string propertyName, string detailMessage) => _DetailMessages.TryAdd(propertyName, detailMessage);
        #endregion
    }
}
