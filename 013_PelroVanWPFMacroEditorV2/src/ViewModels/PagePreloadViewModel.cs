/*
 * Preloads editor pages on request from the messenger. Each page's workspace is loaded through the
 * dispatcher and assigned to CurrentWorkspace so bound views build it, while
 * CurrentPageInPreloading names the page in progress. A show message opens the preload window
 * before the pages and a hide message closes it after them.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Services;
using SiMon_Common.Interfaces.Services;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows.Threading;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public partial class PagePreloadViewModel : ObservableRecipient, IPagePreloadViewModel, IRecipient<PreloadPagesMessage>
    {
        private readonly IEditorWorkspaceService _EditorWorkspaceService;
        private readonly IDispatcherService _DispatcherService;

        [ObservableProperty]
        private IEditorWorkspace? _CurrentWorkspace;

        [ObservableProperty]
        private string _CurrentPageInPreloading = "";

        public PagePreloadViewModel(IEditorWorkspaceService editorWorkspaceService, IDispatcherService dispatcherService, IMessenger messenger) : base(messenger)
        {
            // Activating the recipient registers this instance for PreloadPagesMessage, so Receive
            // gets called.
            IsActive = true;
            _EditorWorkspaceService = editorWorkspaceService;
            _DispatcherService = dispatcherService;

        }

        /// <summary>
        /// Async void because the messenger handler returns nothing, so an exception from
        /// PreloadPages escapes here, after the finally block has hidden the window.
        /// </summary>
        public async void Receive(PreloadPagesMessage message)
        {
            await PreloadPages(message.Pages);
         }

        private async Task PreloadPages(List<EditorPage> pages)
        {
            try
            {
                Messenger.Send(new ShowPagePreloadWindowMessage());
                foreach (var page in pages)
                {
                    CurrentPageInPreloading = page.PageHeader;
                    var workspace = await PreloadPage(page);

                    if (workspace == null)
                        continue;

                    CurrentWorkspace = workspace; //Makes the workspace be generated throug binding making it to be preloaded...
                    // Yielding at Background priority lets the new workspace be laid out and
                    // rendered before the next page replaces it.
                    await Dispatcher.Yield(DispatcherPriority.Background);
                    await Task.Delay(10);
                    Trace.TraceInformation("Preloaded page " + page.PageHeader);
                }

                // Clears the binding so the last preloaded workspace is not left bound.
                CurrentWorkspace = null;
            }
            finally
            {
                // Runs even when loading throws, so the preload window is not left open.
                Messenger.Send(new HidePagePreloadWindowMessage());
            }
        }

        private async Task<IEditorWorkspace?> PreloadPage(EditorPage page)
        {
            // The lambda assigns this captured variable from the dispatcher thread.
            IEditorWorkspace? workspace = null;
            await _DispatcherService.InvokeAsync(async () =>
            {
                workspace = await _EditorWorkspaceService.LoadPagedWorkspace(page, false, null, false);
            });

            return workspace;
        }
    }
}
