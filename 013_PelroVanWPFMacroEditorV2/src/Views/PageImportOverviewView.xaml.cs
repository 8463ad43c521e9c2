/*
 * Dialog content for reviewing a page import, reporting its outcome as an
 * IDialogView<PageImportResult> through InputAccepted or InputCancelled. The constructor builds a
 * private WeakReferenceMessenger, gives it to the new view model together with the cache, export
 * and template names, and listens on it for CloseLocalWindowMessage. CleanUp removes that
 * registration once the dialog is finished with.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;

namespace PelroVan.WPF.MacroEditorV2.Views
{
    /// <summary>
    /// Interaktionslogik für PageImportOverviewView.xaml
    /// </summary>
    public partial class PageImportOverviewView : 
        System.Windows.Controls.UserControl, 
        IDialogView<PageImportResult>
    {
        public event EventHandler<PageImportResult> InputAccepted;
        public event EventHandler InputCancelled;

        /// <summary>
        /// Per-instance messenger, so close messages from this view model cannot reach other
        /// dialogs and theirs cannot reach this one.
        /// </summary>
        private readonly IMessenger _ControlMessenger;
        public PageImportOverviewViewModel ViewModel => (PageImportOverviewViewModel)DataContext;
        public PageImportOverviewView(clsCacheBase cache, EditorPageExport editorPageExport, List<string> allMacroTemplatesSnames = null)
        {
            InitializeComponent();

            var weakMessenger = new WeakReferenceMessenger();
            DataContext = new PageImportOverviewViewModel(cache, editorPageExport, weakMessenger, allMacroTemplatesSnames);

            _ControlMessenger = weakMessenger;
            _ControlMessenger.Register<SiMon_Common.Messages.CloseLocalWindowMessage>
                (
                    this,
                    HandleCloseLocalWindowMessage
                );
        }
        private void HandleCloseLocalWindowMessage(object recipent, SiMon_Common.Messages.CloseLocalWindowMessage message)
        {
            // A missing message, or one without a payload, is treated as a cancel.
            if (message == null || !message.HasPayload)
            {
                this.InputCancelled?.Invoke(this, EventArgs.Empty);
                return;
            }

            // The as-cast gives null for any payload that is not a PageImportResult, so a payload
            // of the wrong type also cancels instead of throwing.
            var closeLocalWindowMessagePayload = message.Payload as PageImportResult;
            // Generally, the 'payload' should be filtered at the sender, but this is how to do it in the receiving Application
            if (closeLocalWindowMessagePayload == null)
            {
                this.InputCancelled?.Invoke(this, EventArgs.Empty);
                return;
            }

            // Only a non-null PageImportResult payload reaches this line and is handed to
            // subscribers unchanged.
            this.InputAccepted?.Invoke(this, closeLocalWindowMessagePayload);
        }

        #region [Methods]
        #region [public]

        public void CleanUp()
        {
            _ControlMessenger.Unregister<SiMon_Common.Messages.CloseLocalWindowMessage>(this);
        }

        #endregion [public]
        #endregion [Methods]
    }
}
