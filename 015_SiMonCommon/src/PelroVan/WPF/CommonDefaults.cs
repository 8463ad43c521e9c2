using SiMon_Classes;

namespace PelroVan.WPF
{
    /// <summary>
    /// Start values for application settings, used when no stored value exists yet.
    /// </summary>
    public static class CommonDefaults
    {
        /// <summary>
        /// Login timeout, with the init-data fetch timeout below; both are plain numbers, so
        /// callers must use the same unit.
        /// </summary>
        public const int TimeoutLoginAttempt = 10;
        public const int TimeoutFetchingInitData = 60;
        public const int ShowLastXLogins = 5;
        public const string DefaultProfileBagName = "Default";
        public const LocalisationType Localisation = LocalisationType.English;
        public const bool ForceRouterConnection = false;
        public const bool ShowDialogAnimations = false;

        /// <summary>
        /// Unique ID for confirmation dialog of removing metagen entries.
        /// </summary>
        public const string MetaGenEntryDeletionDialogID = "metagen_remove_entries_confirmation";

        /// <summary>
        /// Start value for a setting if the metagen entry deletion should be hidden again.
        /// </summary>
        public const bool HideMetaGenDeletionConfirmation = false;
        /// <summary>
        /// Unique ID for the host reload confirmation dialog. Its hide setting is keyed by this ID,
        /// so renaming it brings back confirmations that users had hidden.
        /// </summary>
        public const string ReloadHostConfirmationDialogID = "reload_host_confirmation";

        /// <summary>
        /// Start value for a setting if the host reload should be hidden again.
        /// </summary>
        public const bool HideReloadHostConfirmation = false;
    }
}
