/*
 * Holds one editable global resource schema for a view model and tracks whether the editor text
 * differs from what was last saved into it. The constructor looks the schema up through the
 * derived class's FindCachedResourceSchema, falls back to CreateResourceSchema, and seeds the
 * editor from its bXAML. Edits go through CurrentEditorText, which raises HasUnsavedCode. Save
 * copies the text back into the schema and announces it, and Revert reloads the text from the
 * schema. The save interfaces all funnel into the same Save, while derived classes supply the
 * schema lookup, its creation and the test action.
 */
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using SiMon_Common.Messages;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System.Diagnostics;

namespace RenreNo.WPF.ViewModels
{
    public abstract class ResourcesViewModelBase : DevOpsViewModelCacheBase, ICanSaveCurrent, ICanSaveAll, ICanSave
    {
        // Fields
        protected bool _CurrentlyInitialising;
        /// <summary>
        /// When the schema was found in the cache this is that cached object, so Save writes
        /// straight into it; a freshly created one stays outside the cache until AddGlobalSchema
        /// adds it.
        /// </summary>
        protected readonly clsSchemaXAML _ResourceSchema;
        private string? _CurrentEditorText;
        private string _UnsavedCodeBackup = "";
        private bool _HasUnsavedCode;
        private bool _HasUnsavedCodeBackup;

        // Commands
        public abstract bool CanTestCode {get; set; }

        // Constructor
        public ResourcesViewModelBase(DevOpsCache cache, IMessageService messageService, ILogger logger) : base(cache, messageService, logger)
        {

            // While this flag is set, the CurrentEditorText setter does not mark the code as
            // unsaved.
            _CurrentlyInitialising = true;

            var resourceSchema = FindCachedResourceSchema();
            // A null lookup means no schema with the derived class's identifier exists in the
            // cache yet.
            resourceSchema ??= CreateResourceSchema();

            _ResourceSchema = resourceSchema;
            _CurrentEditorText = resourceSchema.bXAML;

            _CurrentlyInitialising = false;
        }

        protected abstract Task TestCode();

        protected abstract clsSchemaXAML FindCachedResourceSchema();

        protected abstract clsSchemaXAML CreateResourceSchema();

        // Command definitions
        public IAsyncRelayCommand AddGlobalSchemaCommand
        {
            // Each read of these command properties builds a new command instance.
            get => new AsyncRelayCommand(AddGlobalSchema, () => true);
        }

        public IAsyncRelayCommand SaveCommand
        {
            get => new AsyncRelayCommand(Save, () => true);
        }

        public IAsyncRelayCommand RevertCommand
        {
            get => new AsyncRelayCommand(Revert, () => true);
        }

        public IAsyncRelayCommand TestCodeCommand
        {
            // CanExecute reads CanTestCode each time it is evaluated, so a derived class can
            // disable testing by returning false.
            get => new AsyncRelayCommand(TestCode, () => TestCodeCanExecute());
        }

        private bool TestCodeCanExecute() => CanTestCode;

        #region BINDABLE PROPERTIES
        public string? CurrentEditorText
        {
            get => _CurrentEditorText;
            set
            {
                // Any assignment outside initialisation flags unsaved code, even when the new text
                // equals the old one.
                if (!_CurrentlyInitialising)
                    HasUnsavedCode = true;

                SetProperty(ref _CurrentEditorText, value);
            }
        }

        public bool HasUnsavedCode
        {
            get => _HasUnsavedCode;
            set => SetProperty(ref _HasUnsavedCode, value);
        }

        public bool HasUnsavedCodeBackup
        {
            get => _HasUnsavedCodeBackup;
            set => SetProperty(ref _HasUnsavedCodeBackup, value);
        }

        public string UnsavedCodeBackup
        {
            get => _UnsavedCodeBackup;
            set => SetProperty(ref _UnsavedCodeBackup, value);
        }
        #endregion

        #region COMMAND ACTION METHODS
        private async Task AddGlobalSchema()
        {
            var globalResourcesSchema = FindCachedResourceSchema();

            // Returns early when a schema with the same identifier is already cached, so no
            // duplicate entry is added.
            if (globalResourcesSchema != null)
                return;

            _Cache.CachedSchemaXAML.Add(_ResourceSchema);
            await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.XamlSchema, null, false);

            Trace.TraceInformation(SiMon_Languages.Resources.added_global_resources_schema);
        }

        private async Task Save()
        {
            // With nothing unsaved, Save sends no toast and no messages.
            if (HasUnsavedCode)
            {
                var currentCode = CurrentEditorText;
                await SaveSchemaCode(currentCode);

                HasUnsavedCode = false;

                await _MessageService.SendToastMessage(SiMon_Languages.Resources.resources_saved);

                Messenger.Send(new ResourcesHaveBeenSavedMessage());
                await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.XamlSchema, null, false);
            }

            await Task.CompletedTask;
        }

        private async Task SaveSchemaCode(string? code)
        {
            _ResourceSchema.bXAML = code;
            await Task.CompletedTask;
        }

        private async Task Revert()
        {
            if (HasUnsavedCode)
            {
                // Assigning through the property sets HasUnsavedCode to true, so the flag has to
                // be cleared after this line, not before it.
                CurrentEditorText = _ResourceSchema.bXAML;
                HasUnsavedCode = false;
            }

            await Task.CompletedTask;
        }
        #endregion

        #region ICanSaveCurrent IMPLEMENTATION
        public async Task SaveCurrent()
        {
            await Save();
        }
        #endregion

        #region ICanSave IMPLEMENTATION
        public bool HasUnsavedContent() => HasUnsavedCode;
        #endregion

        #region ICanSaveAll IMPLEMENTATION
        /// <summary>
        /// SaveAll and SaveCurrent both save only this one schema.
        /// </summary>
        public async Task SaveAll()
        {
            await Save();
        }
        #endregion
    }
}
