/*
 * Constant identifiers for the editor's confirmation dialogs, together with default flags for
 * hiding those dialogs.
 */
namespace PelroVan.WPF.MacroEditorV2
{
    public static class MacroEditorDefaults
    {
        /// <summary>
        /// The keys are lowercase and underscore-separated, and the constant names do not always
        /// match their key text, as ClearAllELements shows.
        /// </summary>
        public const string MacroEditorClearAllELementsOnCurrentPageDialogID = "macroeditor_clear_all_elements_on_current_page";
        public const string MacroEditorItemDeletionDialogID = "macroeditor_remove_items_and_connections_confirmation";
        public const string MacroEditorAllConnectionsDeletionDialogID = "macroeditor_remove_all_connections_confirmation";
        public const string MacroEditorConnectionDeletionDialogID = "macroeditor_remove_existing_connection";
        public const string MacroEditorSaveUnsavedPagePropertiesDialogID = "macroeditor_save_unsaved_page_properties";
        public const string MacroEditorMacroOccurenceMoreDetailDialogID = "macroeditor_show_more_details_about_macro_occurences";

        /// <summary>
        /// All five defaults are false, so none of these confirmations is hidden by default; the
        /// clear-all dialog has an identifier but no hide flag here.
        /// </summary>
        public const bool HideMacroEditorItemDeletionConfirmation = false;
        public const bool HideMacroEditorAllConnectionsDeletionConfirmation = false;
        public const bool HideMacroEditorConnectionDeletionConfirmation = false;
        public const bool HideMacroEditorSaveUnsavedPagePropertiesConfirmation = false;
        public const bool HideMacroEditorMacroOccurenceMoreDetailConfirmation = false;
    }
}
