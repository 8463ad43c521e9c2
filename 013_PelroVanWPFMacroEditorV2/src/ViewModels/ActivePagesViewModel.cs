/*
 * Keeps a tab collection of editor page wrappers in step with a shared active-pages service and
 * with messages from other view models. Every add or removal goes through the collection-changed
 * handler, which hooks property-change logging and registers or unregisters the page with the
 * service under this instance's Id as parent. Incoming messages add a page unless the service
 * already holds it, or highlight one, but only when the service records this Id as that page's
 * parent. Changing the selection moves the IsCurrentlySelected flag to the new page and sends
 * messages to open its workspace and log the activity.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using Dragablz;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Services;
using SiMon_Classes;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public partial class ActivePagesViewModel : ObservableRecipient, IActivePagesMasterViewModel, IActivePagesViewModel, IRecipient<HighlightPageMessage>, IRecipient<AddPageToActivePagesMessage>
    {
        /// <summary>
        /// Shared registry of active pages and their parent containers, which may also hold pages
        /// owned by other containers.
        /// </summary>
        private readonly IActivePagesService _ActivePagesService;

        public ObservableCollection<EditorPageWrapper> ActivePages { get; } = new();

        public ActivePagesViewModel(
            IActivePagesService activePagesService,
            IInterTabClient interTabClient,
            IMessenger messenger) : base(messenger)
        {
            // Parent key passed to RegisterParent and UnregisterParent, and compared in
            // HighlightActivePage to decide whether a highlight is for this container.
            Id = "ActivePageMaster";
            _ActivePagesService = activePagesService;

            // Setting IsActive on an ObservableRecipient registers this instance for its
            // IRecipient message types, so both Receive methods start getting messages from here
            // on.
            IsActive = true;
            InterTabClient = interTabClient;

            foreach (var activePage in ActivePages)
            {
                activePage.PropertyChanged -= ActivePage_PropertyChanged;
                activePage.PropertyChanged += ActivePage_PropertyChanged;
            }

            // Subscribed last, so the handler below sees every later add and removal and keeps the
            // service in step with this collection.
            ActivePages.CollectionChanged += ActivePages_CollectionChanged;
        }

        /// <summary>
        /// Handed to the Dragablz tab control through binding.
        /// </summary>
        public IInterTabClient InterTabClient { get; }

        public string Id { get; }

        /// <summary>
        /// The generated SelectedActivePage setter calls OnSelectedActivePageChanged only when the
        /// value actually differs.
        /// </summary>
        [ObservableProperty]
        private EditorPageWrapper _SelectedActivePage;

        [RelayCommand]
        private void OpenPageProperties(EditorPageWrapper item)
        {
            var editorPage = item?.Page;
            // A null wrapper or a wrapper without a page sends no message.
            if (editorPage is null) return;

            Messenger.Send(new OpenEditorSettingsFlyoutMessage(EditorSettingsFlyoutMenuType.PageProperties, editorPage));
        }

        [RelayCommand]
        private void ClearPage(EditorPageWrapper item)
        {
            if (item is null) return;

            Messenger.Send(new ClearPageMessage(item));
        }

        [RelayCommand]
        private void Test()
        {
        }

        [RelayCommand]
        private void TestNormalClick()
        {
            // First throws InvalidOperationException when the collection is empty.
            SelectedActivePage = ActivePages.First();
        }

        [RelayCommand]
        private void ExportPage(EditorPageWrapper item)
        {
            var editorPage = item?.Page;
            if (editorPage is null) return;

            Messenger.Send(new ExportPageMessage(editorPage));
        }

        [RelayCommand]
        private void ClosePage(EditorPageWrapper item)
        {
            if (item is null) return;

            if (item.IsGlobalConfiguration)
                return; // Global tab must never close

            // Removal raises CollectionChanged, which unhooks the handler and unregisters the page
            // from the service.
            ActivePages.Remove(item);
        }

        private void ActivePages_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            System.Diagnostics.Trace.TraceInformation($"Tab container for pages now has {ActivePages.Count} items");
            SendActivity($"Tab now contains {ActivePages.Count} items");

            // Add supplies only NewItems, Remove only OldItems, Replace both; OfType drops
            // anything that is not a wrapper.
            var newItems = e.NewItems?.OfType<EditorPageWrapper>();
            var oldItems = e.OldItems?.OfType<EditorPageWrapper>();

            if (newItems is not null)
            {
                foreach (var newItem in newItems)
                {
                    newItem.PropertyChanged += ActivePage_PropertyChanged;
                    // The page is added to the service before its parent is recorded, and on
                    // removal it is removed before its parent is dropped.
                    _ActivePagesService.AddToActivePages(newItem);
                    _ActivePagesService.RegisterParent(newItem, Id);
                }
            }

            if (oldItems is not null)
            {
                foreach (var oldItem in oldItems)
                {
                    oldItem.PropertyChanged -= ActivePage_PropertyChanged;
                    _ActivePagesService.RemoveFromActivePages(oldItem);
                    _ActivePagesService.UnregisterParent(oldItem, Id);
                }
            }
        }

        private void ActivePage_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (sender is not EditorPageWrapper activePage) return;

            var propertyName = e.PropertyName;
            if (string.IsNullOrWhiteSpace(propertyName)) return;

            // Only selection changes are logged; every other property change is ignored.
            if (propertyName.Equals(nameof(activePage.IsCurrentlySelected)))
            {
                var selectedText = activePage.IsCurrentlySelected ? "selected" : "unselected";

                if (activePage.WorkspaceType == WorkspaceType.GlobalConfiguration)
                {
                    System.Diagnostics.Trace.TraceInformation($"Global configuration was {selectedText}");
                }
                else
                {
                    System.Diagnostics.Trace.TraceInformation($"Page {activePage.Header} was {selectedText}");
                }
            }
        }

        public void Receive(AddPageToActivePagesMessage message)
        {
            var pageWrapper = message.PageWrapper;
            // The check asks the service rather than this collection, so a page the service
            // already tracks, even under another parent, is not added here.
            if (_ActivePagesService.ContainsActivePage(pageWrapper)) return;

            ActivePages.Add(pageWrapper);
        }

        public void Receive(HighlightPageMessage message)
        {
            HighlightActivePage(message.PageWrapper);
        }

        private void HighlightActivePage(EditorPageWrapper wrapper)
        {
            // First lookup searches the service's full set; the second lookup below finds the
            // matching wrapper instance inside this container's own collection.
            var existingActivePage = _ActivePagesService.FindActivePage(wrapper.WorkspaceType, wrapper.Page);
            if (existingActivePage is null) return;

            // Pages without a parent, or owned by another container, are left alone, so each
            // container reacts only to its own tabs.
            if (!_ActivePagesService.TryGetParent(wrapper, out var parentId)) return;
            if (parentId != Id) return;

            // Clearing every flag first leaves exactly one selected page once existingActivePage
            // is set.
            foreach (var activePage in ActivePages)
            {
                activePage.IsCurrentlySelected = false;
            }

            existingActivePage.IsCurrentlySelected = true;
            var vm = _ActivePagesService.FindActivePage(ActivePages, wrapper.WorkspaceType, wrapper.Page);
            if (vm is null) return;

            // Triggers OnSelectedActivePageChanged unless vm is already selected, in which case no
            // workspace message is sent.
            SelectedActivePage = vm;
        }

        partial void OnSelectedActivePageChanged(EditorPageWrapper oldValue, EditorPageWrapper newValue)
        {
            // The old page is cleared before the new one is set, so a change from page A to page B
            // leaves only B flagged.
            if (oldValue is not null)
            {
                oldValue.IsCurrentlySelected = false;
            }
            if (newValue is null) return;

            newValue.IsCurrentlySelected = true;

            Messenger.Send(new OpenWorkspaceForEditorPageMessage(
                newValue));
            SendActivity("New page: " + newValue.Header, MessagePriority.Important);
        }

        /// <summary>
        /// Routes the text to the editor activity log through the messenger, at Default priority
        /// unless one is given.
        /// </summary>
        public void SendActivity(string text, MessagePriority priority = MessagePriority.Default)
        {
            var message = new AddMessageToEditorActivityMessage(text, priority);
            Messenger.Send(message);
        }
    }
}
