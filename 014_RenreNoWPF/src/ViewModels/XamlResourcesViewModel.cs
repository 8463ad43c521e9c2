/*
 * Binds the shared resource editor to the global WPF schema and adds a test that checks whether
 * the editor text parses as a WPF resource dictionary. The schema is found in the cache by a fixed
 * name or created with starter text. An update message, registered at construction and
 * unregistered in CleanUp, reloads the editor and backs up unsaved edits. TestCode shows a busy
 * state and parses on a worker thread through the injected parser service. It then records the
 * outcome in HasCompileErrors and CurrentCompileException and reports it in a toast.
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
using SiMon_Languages;
using SiMon_XAML_DLL;
using System.Diagnostics;
using System.Windows;

namespace RenreNo.WPF.ViewModels
{
    public class XamlResourcesViewModel : ResourcesViewModelBase, ICleanUp
    {
        // Fields
        private const string _GlobalResourcesIdentifier = "_GlobalResources";
        private const string _GlobalResourcesHelperText = @"<!-- Add global resources specifically for wpf schemas into this file -->" + "\r\n\r\n";

        private readonly IXamlParserService _XamlParserService;

        private bool _HasCompileErrors;
        private Exception? _CurrentCompileException;
        /// <summary>
        /// Starts true, so TestCodeCommand is enabled unless this value is changed.
        /// </summary>
        private bool _CanTestCode = true;

        // Constructor
        public XamlResourcesViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger, IXamlParserService xamlParserService) : base(cache, messageService, logger) 
        { 
            _XamlParserService = xamlParserService;

            RegisterMessageHandler();
        }

        // Bindable properties
        public bool HasCompileErrors
        {
            get => _HasCompileErrors;
            set => SetProperty(ref _HasCompileErrors, value);
        }

        /// <summary>
        /// Holds the exception from the last failed parse; it is null after a successful test, and
        /// also when parsing failed by returning null without throwing.
        /// </summary>
        public Exception? CurrentCompileException
        {
            get => _CurrentCompileException;
            set => SetProperty(ref _CurrentCompileException, value);
        }

        public override bool CanTestCode
        {
            get => _CanTestCode;
            set => SetProperty(ref _CanTestCode, value);
        }

        #region MESSAGING METHODS
        private void RegisterMessageHandler()
        {
            _Messenger.Register<XamlResourcesHaveBeenUpdatedMessage>(this, HandleXamlResourcesHaveBeenUpdatedMessage);
        }

        private void UnregisterMessageHandler()
        {
            _Messenger.Unregister<XamlResourcesHaveBeenUpdatedMessage>(this);
        }

        private void HandleXamlResourcesHaveBeenUpdatedMessage(object recipient, XamlResourcesHaveBeenUpdatedMessage message)
        {
            Trace.TraceInformation("Updating global wpf xaml resource code.");

            if (HasUnsavedCode)
            {
                UnsavedCodeBackup = CurrentEditorText;
                HasUnsavedCodeBackup = true;

                Trace.TraceInformation("Creating a backup of the current editor text, since there have been unsaved changes.");
            }

            CurrentEditorText = _ResourceSchema.bXAML;
            // Cleared after the reload because setting CurrentEditorText marks the code as
            // unsaved.
            HasUnsavedCode = false;
        }
        #endregion

        #region BASE ABSTRACT METHODS
        protected override async Task TestCode()
        {
            try
            {
                _MessageService.SendBusyMessage(true, Resources.testing_resources, false, _Cache.Identifier);

                // A null editor text is tested as an empty string.
                var xamlCode = CurrentEditorText ?? "";

                // use the injected service to parse the schema's XAML as WPF ResourceDictionary
                object? parsingResult = null;
                Exception? parsingException = null;

                // Parsing runs off the calling thread, and its result and any exception are
                // captured in these locals, so a parse error is reported as a compile error
                // instead of reaching the outer catch.
                await Task.Run(() =>
                {
                    try
                    {
                        parsingResult = _XamlParserService.ParseXamlStringAsResourceDictionary(xamlCode);
                    }
                    catch (Exception ex)
                    {
                        parsingException = ex;
                    }
                });

                // A null result counts as a failure even without an exception, and in that case
                // CurrentCompileException is left null.
                if (parsingResult == null || parsingException != null)
                {
                    HasCompileErrors = true;
                    CurrentCompileException = parsingException;
                    await _MessageService.SendToastMessage(Resources.could_not_parse_resources_successfully_see_compile_error_tab);
                }
                else
                {
                    // success (XAML valid)
                    HasCompileErrors = false;
                    CurrentCompileException = null;
                    await _MessageService.SendToastMessage(Resources.no_issues_during_testing);
                }
            }
            catch (Exception ex)
            {
                // Reached for failures outside the parse itself, such as while sending messages;
                // these are logged and not shown as compile errors.
                await _MessageService.SendToastMessage(Resources.exception_during_code_compilation);
                _Logger.LogError(ex);
            }
            finally
            {
                // Runs on every exit path, so the busy state is cleared whether the test
                // succeeded, failed or threw.
                _MessageService.SendBusyMessage(false, "", false, "");
            }
        }

        protected override clsSchemaXAML FindCachedResourceSchema()
        {
            // Returns null when no cached schema has this name, ignoring case, and the base
            // constructor then creates one.
            return _Cache.CachedSchemaXAML.FirstOrDefault(x => x.sName.Equals(_GlobalResourcesIdentifier, StringComparison.OrdinalIgnoreCase));
        }

        protected override clsSchemaXAML CreateResourceSchema()
        {
            return new clsSchemaXAML()
            {
                sName = _GlobalResourcesIdentifier,
                bez = "Global WPF resources",
                bXAML = _GlobalResourcesHelperText
            };
        }
        #endregion

        #region ICleanUp implementation
        public void CleanUp()
        {
            UnregisterMessageHandler();
        }
        #endregion
    }
}
