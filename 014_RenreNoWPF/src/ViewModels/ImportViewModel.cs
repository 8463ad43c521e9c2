using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using System;
using System.Threading.Tasks;
using SiMon_Classes;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using RenreNo.WPF.Services;
using SiMon_Classes;

namespace RenreNo.WPF.ViewModels
{
    public partial class ImportViewModel : DevOpsViewModelCacheBase
    {
        /// <summary>
        /// Stays true once any import has ended, whether it succeeded or not.
        /// </summary>
        [ObservableProperty]
        private bool _HasAnyImportFinished;

        [ObservableProperty]
        private DateTime _LastImportStarted;

        [ObservableProperty]
        private DateTime _LastImportFinished;

        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        // CONSTRUCTOR
        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        #region CONSTRUCTOR

        public ImportViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger)
        : base(cache, messageService, logger) 
        {
        }

        #endregion

        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        // PROPERTIES
        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        #region PROPERTIES

        public IAsyncRelayCommand ImportFromFolderCommand => new AsyncRelayCommand(ImportFromFolder, () => true);
        /// <summary>
        /// Imports a plain export: the password prompt is skipped and the empty password is passed
        /// on.
        /// </summary>
        public IAsyncRelayCommand ImportFromFolderWithoutEncryptionCommand => new AsyncRelayCommand(ImportFromFolderWithoutEncryption, () => true);

        #endregion

        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        // EVENTS
        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        #region EVENTS

        private async Task ImportFromFolder()
        {
            await Import(false);
        }

        private async Task ImportFromFolderWithoutEncryption()
        {
            await Import(true);
        }

        #endregion

        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        // METHODS
        //++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        #region METHODS

        private async Task Import(bool skipEncryption)
        {
            // A null path means the directory dialog was cancelled or gave no folder; nothing is
            // imported and no busy state is entered.
            string? selectedPath = await OpenDirectorySelector(false);
            if (selectedPath is null)
            {
                await _MessageService.SendToastMessage("Invalid directory path");
                return;
            }

            string password = "";
            // With skipEncryption the password stays empty; a cancelled password prompt also
            // yields an empty password rather than aborting the import.
            if (!skipEncryption)
            {
                PasswordInput? passwordResult = await GetUserPasswordInput("Please enter password to decrypt", "Please enter password");
                password = passwordResult?.Password ?? "";
            }

            try
            {
                _MessageService.SendBusyMessage(true, "Importing", true, _Cache.Identifier);
                LastImportStarted = DateTime.Now;
                AddToActivityLog("Import has started from " + selectedPath, MessagePriority.Success, true);

                // Captured here, while still on the GUI thread, so the importer can post back to
                // it from the background thread started below.
                var guiThreadContext = System.Threading.SynchronizationContext.Current!;
                string errorModule = "";
                // Create a temporary progress instance that is used to show progress on the GUI as the page reloads itself before each import step.
                var progress = new Progress<clsDateString>(x => AddToActivityLog(x, true)); // we don't show errors on the GUI here, but in a message box

                // Explicitly create a background thread for the import. Import itself is done on a background thread, but there is no await inside,
                // thus we would freeze the ui, some import steps are already done but no redraw of the activity log has been done yet.
                DevOpsCacheImporter cacheImporter = new(_Cache, _Cache.xNetAES, clsCacheBase.AES_Salt);
                // Task.Run keeps the GUI responsive so each progress report can redraw the
                // activity log. errorModule is passed by ref and is read after the await to name
                // the failing module.
                bool wasSuccessful = await Task.Run(() => cacheImporter.StartImportFromFile(selectedPath, skipEncryption, password, guiThreadContext, ref errorModule, progress));
                if (wasSuccessful)
                {
                    await _MessageService.SendToastMessage("Successfully imported!");
                    // Sent only on success, so listeners of ImportHasFinishedMessage never see a
                    // failed import.
                    NotifyImportHasFinished();
                }
                else
                {
                    // An empty or whitespace module name gives no suffix, so the toast reads
                    // "...during import. Wrong password?".
                    string moduleID = string.IsNullOrWhiteSpace(errorModule) ? "" : " of module " + errorModule;
                    await _MessageService.SendToastMessage("There have been issues during import" + moduleID + ". Wrong password?");
                }
                string readableResult = wasSuccessful ? " and was successful." : ", but there have been issues.";
                AddToActivityLog("Import has finished" + readableResult, MessagePriority.Default, true);
                LastImportFinished = DateTime.Now;

                // Send a message that items have been saved (it means the new data) so that other DevOps windows can update their underlying data.
                // But don't ask to save content changes in unsaved content storage.
                // 
                // Case: User changes URL and port of SmartMonitoring.System -> goes to other page without saving.
                //       Triggers pop-up that there are unsaved changes. Press cancel and press the import button.
                //       After successful import, we don't want to have any unsaved content changes.
                //       Consequence: After import was done, there is no pop-up asking the user to save his changes in unsaved content when switching page AFTER an import was done.
                await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Unspecified, null, false);
            }
            finally
            {
                // Make the usercontrol enable again
                _MessageService.SendBusyMessage(false, "", false, "");
                // Set in finally, so it becomes true after a failed import or an exception too; it
                // does not mean the import succeeded.
                HasAnyImportFinished = true;
            }
        }

        private void NotifyImportHasFinished()
        {
            // Sent even when no window is listening for the message.
            SendMessage_DontCareForNoRecipient(new ImportHasFinishedMessage());
        }

        #endregion
    }
}
