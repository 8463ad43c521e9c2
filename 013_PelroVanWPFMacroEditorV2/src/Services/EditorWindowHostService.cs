/*
 * Hosts the editor's secondary windows on behalf of a MetroWindow owner. Cache analysis windows
 * open on demand, and a page preview opens its own workspace window. Two long-lived windows, the
 * activity log and the page preload window, are built once in the constructor and hidden instead
 * of closed. Messenger messages open cache analysis windows and show or hide the preload window.
 * Cache analysis windows and the two persistent windows are tracked in _OpenedWindows.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.Controls;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Messages;
using PelroVan.WPF.Controls;
using PelroVan.WPF.MacroEditorV2.Controls;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using PelroVan.WPF.MacroEditorV2.Windows;
using System.ComponentModel;
using System.Windows;

namespace PelroVan.WPF.MacroEditorV2.Services
{
    public class EditorWindowHostService : ObservableRecipient, IEditorWindowHostService,
    IRecipient<OpenCacheAnalysisWindowMessage>,
    IRecipient<ShowPagePreloadWindowMessage>,
    IRecipient<HidePagePreloadWindowMessage>
    {
        /// <summary>
        /// Cache analysis windows leave this list in Window_Closed. The activity log and preload
        /// windows stay in it because their closing is cancelled. Preview windows are never added.
        /// </summary>
        private readonly List<Window> _OpenedWindows = [];

        private readonly MetroWindow _WindowOwner;
        private readonly clsCacheBase _Cache;
        private readonly IEditorActivityLogViewModel _EditorActivityLogViewModel;
        private readonly EditorActivityLogWindow _EditorActivityLogWindow;
        private readonly IEditorMacroSNameGenerator _EditorMacroSNameGenerator;
        private readonly IPagePreloadViewModel _PagePreloadViewModel;
        private readonly PagePreloadWindow _PagePreloadWindow;

        public EditorWindowHostService(MetroWindow windowOwner, 
                                       clsCacheBase cache, 
                                       IEditorActivityLogViewModel editorActivityLogViewModel, 
                                       IPagePreloadViewModel pagePreloadViewModel,
                                       IMessenger messenger,
                                       IEditorMacroSNameGenerator sNameGenerator) : base(messenger)
        {
            _EditorMacroSNameGenerator = sNameGenerator;
            _WindowOwner = windowOwner;
            _Cache = cache;
            _EditorActivityLogViewModel = editorActivityLogViewModel;
            _PagePreloadViewModel = pagePreloadViewModel; 

            // We do this on creation of the service to ensure that we do not miss any log items
            _EditorActivityLogWindow = CreateActivityLogWindow();
            // Both persistent windows exist before the service starts receiving messages, so the
            // show and hide handlers can use the field directly.
            _PagePreloadWindow = CreatePagePreloadWindow();

            // Setting IsActive registers the IRecipient handlers with the messenger. It comes last
            // so no message arrives before the windows are created.
            IsActive = true;
        }

        #region Interfaces
        #region "IEditorWindowHostService"
        #region Cache Analysis
        public void Receive (OpenCacheAnalysisWindowMessage message)
        {
            OpenCacheAnalysisWindow(message.EditorItemCache);
        }
        public void OpenCacheAnalysisWindow(EditorPage editorPage)
        {
            if (editorPage is null)
                return;

            // If no cache is loaded, it tries to load one. If that also yields null, nothing opens
            // and no message is shown.
            EditorItemCache? editorCache = editorPage.LoadedCache;

            if (editorCache is null)
                editorCache = editorPage.TryLoadingEditorItemCache();

            if (editorCache is null)
                return;

            OpenCacheAnalysisWindow(editorCache);
        }
        public void OpenCacheAnalysisWindow(EditorItemCache editorCache)
        {
            if (editorCache is null)
                return;

            clsCacheBase? cache = _Cache;
            if (cache is null)
                return;

            // Every call builds a new window, so repeated requests open several analysis windows
            // side by side. Setting Owner keeps them tied to the main window.
            EditorCacheAnalysisWindow window = new(cache, editorCache, _EditorMacroSNameGenerator, null, false)
            {
                Owner = _WindowOwner
            };

            window.Closed += Window_Closed;
            window.Show();

            // The window is added after Show, and Window_Closed removes it again when it closes.
            _OpenedWindows.Add(window);
        }
        private void Window_Closed(object? sender, EventArgs e)
        {
            if(sender is not Window w)
                return;

            _OpenedWindows.Remove(w);

        }
        #endregion

        #region Page Preview
        /// <summary>
        /// Unlike cache analysis, a cache that cannot be loaded here produces a toast on the
        /// service's messenger before returning.
        /// </summary>
        public async Task OpenPagePreview(EditorPage page)
        {
            if (page is null)
                return;
            
            EditorItemCache? editorCache = page.LoadedCache;

            if (editorCache is null)
            {
                editorCache = page.TryLoadingEditorItemCache();

                if (editorCache is null)
                {
                    Messenger.Send(new ToastMessage(true, "The editor item cache could not be loaded"));
                    return;
                }
            }
            
            // The preview works on a DummyCache filled from the main cache rather than on the main
            // cache itself.
            var cache = BuildTempCache();

            // A fresh messenger per preview keeps its InitialiseEditorCacheMessage away from
            // recipients on the service's shared messenger.
            WeakReferenceMessenger messenger = new();
            // Progress reports from initialisation are written to trace output only.
            var p = new Progress<clsDateString>(a => System.Diagnostics.Trace.TraceInformation(a.StringValue));

            BusyControl busyControl = new();

            EditorWorkspace control = new()
            {
                ControlMessenger = messenger
            };

            // Busy notifications from the workspace are copied onto busyControl's IsBusy and
            // BusyMessage.
            control.IsBusy += async (_, b) =>
            {
                busyControl.IsBusy = b.IsBusy;
                busyControl.BusyMessage = b.Message;
                await Task.CompletedTask;
            };

            var window = new MetroWindow()
            {
                Content = control
            };

            window.Show();

            // The message is sent after the window is shown, so the workspace is already displayed
            // when it receives the caches.
            var message = new InitialiseEditorCacheMessage(cache, editorCache, null, p, null);

            messenger.Send<InitialiseEditorCacheMessage>(message);

            // Awaits only a completed task, so callers resume once the message is sent, not when
            // the preview finishes initialising.
            await Task.CompletedTask;
        }
        private DummyCache BuildTempCache()
        {
            clsCacheBase mainCache = _Cache;
            DummyCache cache = new();

            // TryAdd leaves an existing key untouched instead of throwing, though the new
            // dictionary starts empty.
            foreach (var (key, value) in mainCache.NewDKCacheDictionary)
                cache.NewDKCacheDictionary.TryAdd(key, value);

            // The template and macro lists are appended in the main cache's order.
            foreach (clsMacroVorlage vorlage in mainCache.CachedMacroVorlagen)
                cache.CachedMacroVorlagen.Add(vorlage);

            foreach (clsMacro macro in mainCache.CachedMacros)
                cache.CachedMacros.Add(macro);

            return cache;
        }
        #endregion

        #region Editor Activity Log
        public void OpenEditorActivityLog()
        {
            // This method exists on this service really for one reason and that being the fact that we need to be able to 
            // automatically open it when we active the BusyControl. To do that we need some control over 
            // how open the window and when - whilst still allowing it and its view model to be MVVM driven.

            // It's used so that the user can view the Macros that are being built/updated as we do that, so that they 
            // know what the process is doning and where there's problems that are occuring.

            EditorActivityLogWindow window = _EditorActivityLogWindow;

            // A minimised window still reports IsVisible as true. Without this restore, the early
            // return below would leave it minimised.
            if (window.WindowState == WindowState.Minimized)
            {
                window.WindowState = WindowState.Normal;
            }

            if (window.IsVisible == true)
                return;

            // Reached only when the window is hidden, such as after the user closed it, which
            // CancelWindowClosing turned into a hide.
            window.Show();
            window.BringIntoView();
        }
        private EditorActivityLogWindow CreateActivityLogWindow()
        {
            IEditorActivityLogViewModel vm = _EditorActivityLogViewModel;

            EditorActivityLogWindow window = new()
            {
                DataContext = vm
            };

            // Cancelling the close keeps this one instance, with its view model and collected log
            // items, available to show again.
            window.Closing += CancelWindowClosing;

            _OpenedWindows.Add(window);

            return window;
        }
        #endregion

        #region Page Preload
        private PagePreloadWindow CreatePagePreloadWindow()
        {
            IPagePreloadViewModel vm = _PagePreloadViewModel;

            PagePreloadWindow window = new()
            {
                DataContext = vm,
            };

            window.Closing += CancelWindowClosing;

            _OpenedWindows.Add(window);

            return window;
        }
        /// <summary>
        /// Shared by both persistent windows. Hiding and cancelling replaces a real close, so the
        /// instance is never disposed.
        /// </summary>
        private void CancelWindowClosing(object? sender, CancelEventArgs e)
        {
            if (sender is not Window w)
                return;

            w.Hide();
            e.Cancel = true;
        }
        /// <summary>
        /// Shows the same instance built in the constructor every time, so preload state in the
        /// view model carries over between showings.
        /// </summary>
        public void Receive(ShowPagePreloadWindowMessage message)
        {
            _PagePreloadWindow.Show();
        }

        public void Receive(HidePagePreloadWindowMessage message)
        {
            _PagePreloadWindow.Hide();
        }
        #endregion
        #endregion
        #endregion
    }
}
