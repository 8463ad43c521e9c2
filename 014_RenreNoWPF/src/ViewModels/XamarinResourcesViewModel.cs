/*
 * Binds the shared resource editor to the global Xamarin schema, which is found in the cache by a
 * fixed name or else built with starter text. The view model listens for an update message from
 * construction until CleanUp unregisters it. On that message the editor reloads the schema's
 * current bXAML, first keeping any unsaved text as a backup. Testing is disabled: CanTestCode
 * starts false and TestCode does nothing.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Packages;
using SiMon_Classes;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using RenreNo.WPF.ViewModels;
using RenreNo.WPF.Views;
using System.Diagnostics;

namespace RenreNo.WPF.ViewModels
{
    public class XamarinResourcesViewModel : ResourcesViewModelBase, ICleanUp
    {
        // Fields
        private const string _GlobalResourcesIdentifier = "_GlobalResources_Xamarin";
        private const string _GlobalResourcesHelperText = @"<!-- Add global resources specifically for xamarin schemas into this file -->" + "\r\n\r\n";

        private bool _CanTestCode = false;

        // Constructor
        public XamarinResourcesViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger) : base(cache, messageService, logger)
        {
            RegisterViewModelMessageHandler();
        }

        #region MESSAGING METHODS
        private void RegisterViewModelMessageHandler()
        {
            _Messenger.Register<XamarinResourcesHaveBeenUpdatedMessage>(this, HandleXamarinResourcesHaveBeenUpdatedMessage);
        }

        private void UnregisterViewModelMessageHandler()
        {
            _Messenger.Unregister<XamarinResourcesHaveBeenUpdatedMessage>(this);
        }

        private void HandleXamarinResourcesHaveBeenUpdatedMessage(object recipient, XamarinResourcesHaveBeenUpdatedMessage message)
        {
            Trace.TraceInformation("Updating global xamarin resource code.");

            // Unsaved edits are copied into UnsavedCodeBackup before the reload overwrites them,
            // so they can still be recovered.
            if (HasUnsavedCode)
            {
                UnsavedCodeBackup = CurrentEditorText;
                HasUnsavedCodeBackup = true;

                Trace.TraceInformation("Creating a backup of the current editor text, since there have been unsaved changes.");
            }

            CurrentEditorText = _ResourceSchema.bXAML;
            // Reset after the assignment because the CurrentEditorText setter has just flagged the
            // reloaded text as unsaved.
            HasUnsavedCode = false;
        }
        #endregion

        public override bool CanTestCode 
        { 
            get => _CanTestCode;
            set => SetProperty(ref _CanTestCode, value);
        }

        #region BASE ABSTRACT METHODS
        protected override async Task TestCode()
        {
            await Task.CompletedTask;
        }

        protected override clsSchemaXAML FindCachedResourceSchema()
        {
            // Matching is case-insensitive on the whole name, so it does not pick up the WPF
            // schema named without the Xamarin suffix; it returns null when none exists, and the
            // base constructor then creates one.
            return _Cache.CachedSchemaXAML.FirstOrDefault(x => x.sName.Equals(_GlobalResourcesIdentifier, StringComparison.OrdinalIgnoreCase));
        }

        protected override clsSchemaXAML CreateResourceSchema()
        {
            // The new schema is not added to the cache here; AddGlobalSchema does that.
            return new clsSchemaXAML()
            {
                sName = _GlobalResourcesIdentifier,
                bez = "Global xamarin resources",
                bXAML = _GlobalResourcesHelperText
            };
        }
        #endregion

        #region ICleanUp implementation
        public void CleanUp()
        {
            UnregisterViewModelMessageHandler();
        }
        #endregion
    }
}
