/*
 * Holds process-wide settings as static auto-properties with defaults: a quick-save flag, four
 * timeouts, and flags that change UI behavior or suppress confirmations. Because the state is
 * static and mutable, any caller sees a value as soon as another sets it, and nothing here
 * validates or persists the values.
 */
namespace RenreNo.WPF;

/// <summary>
/// Setters are public and unsynchronized, so values written from several threads are not
/// coordinated.
/// </summary>
public static class AppSettings
{
    public static bool UseQuickSave { get; set; } = false;

    /// <summary>
    /// The timeouts are plain ints with no range check, so zero or negative values are stored
    /// exactly as assigned.
    /// </summary>
    public static int TimeoutLoginAttempt { get; set; } = 20; //Default login attempt within 20 seconds
    public static int TimeoutFetchingInitialData { get; set; } = 60; //Default fetching initial data within 60 seconds
    public static int TimeoutWaitingForReload { get; set; } = 25; //Default waiting for reload period is 25 seconds
    public static int TimeoutTransferringData { get; set; } = 30; //Default transferring data within 30 seconds

    /// <summary>
    /// This defaults to true, unlike every other flag in this class.
    /// </summary>
    public static bool IgnoreBC3500CompilerError { get; set; } = true;
    public static bool AlwaysShowFullDataKonfigInfo { get; set; } = false;

    public static bool ShowDialogAnimations { get; set; } = false;

    /// <summary>
    /// Each Hide flag starts false, so every confirmation is shown until that flag is set.
    /// </summary>
    public static bool HideMacroEditorItemDeletionConfirmation { get; set; } = false;
    public static bool HideMacroEditorAllConnectionDeletionConfirmation { get; set; } = false;
    public static bool HideMacroEditorConnectionDeletionConfirmation { get; set; } = false;

    public static bool HideApplyPackageChangesToFullCodeConfirmation { get; set; } = false;
    public static bool HideHasUnsavedChangesConfirmation { get; set; } = false;
    public static bool HideHasUntransferredChangesConfirmation { get; set; } = false;
    public static bool HideLogoutConfirmation { get; set; } = false;
    public static bool HideCollectionItemDeletionConfirmation { get; set; } = false;
    public static bool HideMetaGenDeletionConfirmation { get; set; } = false;
    public static bool HidePushPrevDKValueConfirmation { get; set; } = false;
    public static bool HidePushMultiplePrevDKValuesConfirmation { get; set; } = false;
    public static bool HideReloadHostConfirmation { get; set; } = false;
    public static bool HideRemovePageConfirmation { get; set; } = false;
    public static bool HideSaveAllUnsavedChangesConfirmation { get; set; } = false;
    public static bool HideTransferToHostWhenSavingConfirmation { get; set; } = false;
    public static bool HideUninstallPackageConfirmation { get; set; } = false;


}
