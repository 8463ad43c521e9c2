/*
 * Backs a dialog that lists what one or more package import containers hold, split into one list
 * per entry kind, with a shared text filter and a detail action. LoadContent empties every list,
 * copies the containers in, and flattens each container's loading results into typed entry lists.
 * It also records which container each entry came from, then refreshes every view and publishes
 * the per-kind totals. The views are built once in the constructor over these same list instances,
 * so the lists are refilled in place and never replaced. Editing StringFilter refreshes all views.
 * ShowItemDetails looks up an entry's container to find its loaded result and sends a message to
 * open a detail view, while Accept and Cancel raise the dialog events.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using SiMon_Common.Interfaces;
using SiMon_Common.Messages.Async;
using SiMon_Common.Packages.Models;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows.Data;

namespace RenreNo.WPF.ViewModels
{
    public partial class ImportContainerContentViewModel : DevOpsViewModelBase,
        IDialogViewModel<YesNoCancelDialogResult>
    {
        /// <summary>
        /// The Accept command raises this with Yes; no other code here raises it.
        /// </summary>
        public event EventHandler<YesNoCancelDialogResult>? InputAccepted;
        public event EventHandler? InputCancelled;

        /// <summary>
        /// These totals are set only at the end of LoadContent from the full lists, so they ignore
        /// StringFilter and do not shrink when the filter hides rows.
        /// </summary>
        [ObservableProperty]
        private int _MacrosCount = 0;
        [ObservableProperty]
        private int _MacroTemplatesCount = 0;
        [ObservableProperty]
        private int _CommonMacroCodeCount = 0;
        [ObservableProperty]
        private int _WpfSchemasCount = 0;
        [ObservableProperty]
        private int _WpfResourcesCount = 0;
        [ObservableProperty]
        private int _AvaloniaSchemasCount = 0;
        [ObservableProperty]
        private int _AvaloniaResourcesCount = 0;
        [ObservableProperty]
        private int _AvaloniaStylesCount = 0;
        [ObservableProperty]
        private int _XamarinSchemasCount = 0;
        [ObservableProperty]
        private int _XamarinResourcesCount = 0;
        [ObservableProperty]
        private int _MacroEditorPagesCount = 0;
        [ObservableProperty]
        private int _ImagesCount = 0;
        [ObservableProperty]
        private int _MarkdownItemsCount = 0;

        /// <summary>
        /// Every view made by CreateAndAdd lands here so UpdateAllCollections can refresh them all
        /// together.
        /// </summary>
        private readonly List<ICollectionView> _CollectionViews = [];
        /// <summary>
        /// Filled by AddItems and read by ShowItemDetails to get back from a displayed entry to the
        /// container that holds its loaded result.
        /// </summary>
        private readonly Dictionary<PMEntryBase, PackageImportContainer> _ContainersForEntry = [];
        private readonly List<PMmacroEntry> _Macros = [];
        private readonly List<PMmacroTemplateEntry> _MacroTemplates = [];
        private readonly List<PMallgMacroCodeEntry> _CommonMacroCode = [];
        private readonly List<PMxamlEntry> _WpfSchemas = [];
        private readonly List<PMxamlStyleEntry> _WpfResources = [];
        private readonly List<PMAvaloniaSchemaEntry> _AvaloniaSchemas = [];
        private readonly List<PMAvaloniaResourceEntry> _AvaloniaResources = [];
        private readonly List<PMAvaloniaStyleEntry> _AvaloniaStyles = [];
        private readonly List<PMxamarinEntry> _XamarinSchemas = [];
        private readonly List<PMxamarinStyleEntry> _XamarinResources = [];
        private readonly List<PMmacroEditorPageEntry> _MacroEditorPages = [];
        private readonly List<PMimageEntry> _Images = [];
        private readonly List<PMMarkdownEntry> _MarkdownItems = [];

        /// <summary>
        /// Source of the Packages view, which is the one view left unfiltered.
        /// </summary>
        private readonly List<PackageImportContainer> _Containers = [];

#pragma warning disable IDE0060 // Nicht verwendete Parameter entfernen
        [ObservableProperty]
        private string _StringFilter = string.Empty;

        /// <summary>
        /// The views do not re-run their Filter on their own, so every change, including clearing
        /// the text, must refresh all of them.
        /// </summary>
        partial void OnStringFilterChanged(string value)
        {
            UpdateAllCollections();
        }
#pragma warning restore IDE0060 // Nicht verwendete Parameter entfernen

        /// <summary>
        /// Each view wraps one list field, so those fields must keep the same list instances for
        /// the view's whole life.
        /// </summary>
        public ImportContainerContentViewModel(IMessageService messageService, ILogger logger) : base(messageService, logger)
        {
            Packages = CreateAndAdd(_Containers, false);
            Macros = CreateAndAdd(_Macros);
            MacroTemplates = CreateAndAdd(_MacroTemplates);
            CommonMacroCode = CreateAndAdd(_CommonMacroCode);
            WpfSchemas = CreateAndAdd(_WpfSchemas);
            WpfResources = CreateAndAdd(_WpfResources);
            AvaloniaSchemas = CreateAndAdd(_AvaloniaSchemas);
            AvaloniaResources = CreateAndAdd(_AvaloniaResources);
            AvaloniaStyles = CreateAndAdd(_AvaloniaStyles);
            XamarinSchemas = CreateAndAdd(_XamarinSchemas);
            XamarinResources = CreateAndAdd(_XamarinResources);
            MacroEditorPages = CreateAndAdd(_MacroEditorPages);
            Images = CreateAndAdd(_Images);
            MarkdownItems = CreateAndAdd(_MarkdownItems);
        }

        /// <summary>
        /// GetDefaultView returns the WPF default view for that source object. Packages skips the
        /// filter because containers are not PMEntryBase, and ItemFilter would return false for
        /// each one and hide every row.
        /// </summary>
        private ICollectionView CreateAndAdd(object source, bool addFilter = true)
        {
            var view = CollectionViewSource.GetDefaultView(source);
            if (addFilter)
                view.Filter = ItemFilter;
            _CollectionViews.Add(view);

            return view;
        }

        public ICollectionView Packages { get; }
        public ICollectionView Macros { get; }
        public ICollectionView MacroTemplates { get; }
        public ICollectionView CommonMacroCode { get; }
        public ICollectionView WpfSchemas { get; }
        public ICollectionView WpfResources { get; }
        public ICollectionView AvaloniaSchemas { get; }
        public ICollectionView AvaloniaResources { get; }
        public ICollectionView AvaloniaStyles { get; }
        public ICollectionView XamarinSchemas { get; }
        public ICollectionView XamarinResources { get; }
        public ICollectionView MacroEditorPages { get; }
        public ICollectionView Images { get; }
        public ICollectionView MarkdownItems { get; }


        /// <summary>
        /// Contains no await, so all work runs synchronously on the caller's thread. The containers
        /// sequence is enumerated twice, once by AddRange and once by the loop, so a lazy sequence
        /// is evaluated twice.
        /// </summary>
        public async Task LoadContent(IEnumerable<PackageImportContainer> containers)
        {
            ClearCollections();
            _Containers.AddRange(containers);

            foreach (var container in containers)
            {
                AddContainerItems(container);
            }

            // The backing lists are plain List instances that raise no change notifications, so
            // the views only show the new items after this refresh.
            UpdateAllCollections();

            // Update counts
            MacrosCount = _Macros.Count;
            // Example: two containers holding 3 and 2 macros give MacrosCount 5, even when the
            // filter currently shows none of them.
            MacroTemplatesCount = _MacroTemplates.Count;
            CommonMacroCodeCount = _CommonMacroCode.Count;
            WpfSchemasCount = _WpfSchemas.Count;
            WpfResourcesCount = _WpfResources.Count;
            AvaloniaSchemasCount = _AvaloniaSchemas.Count;
            AvaloniaResourcesCount = _AvaloniaResources.Count;
            AvaloniaStylesCount = _AvaloniaStyles.Count;
            XamarinSchemasCount = _XamarinSchemas.Count;
            XamarinResourcesCount = _XamarinResources.Count;
            MacroEditorPagesCount = _MacroEditorPages.Count;
            ImagesCount = _Images.Count;
            MarkdownItemsCount = _MarkdownItems.Count;
        }

        /// <summary>
        /// Lists are emptied in place rather than reassigned, because the views in _CollectionViews
        /// still point at these exact instances.
        /// </summary>
        private void ClearCollections()
        {
            _Containers.Clear();
            _Macros.Clear();
            _MacroTemplates.Clear();
            _CommonMacroCode.Clear();
            _WpfSchemas.Clear();
            _WpfResources.Clear();
            _AvaloniaSchemas.Clear();
            _AvaloniaResources.Clear();
            _AvaloniaStyles.Clear();
            _Images.Clear();
            _XamarinSchemas.Clear();
            _XamarinResources.Clear();
            _MacroEditorPages.Clear();
            _MarkdownItems.Clear();
        }

        /// <summary>
        /// Each kind goes to its own list. The markdown list is fed from the container's
        /// MarkdownFiles.
        /// </summary>
        private void AddContainerItems(PackageImportContainer container)
        {
            AddItems(_Macros, container.Macros, container);
            AddItems(_MacroTemplates, container.MacroTemplates, container);
            AddItems(_CommonMacroCode, container.CommonMacroCode, container);
            AddItems(_WpfSchemas, container.WpfSchemas, container);
            AddItems(_WpfResources, container.WpfResources, container);
            AddItems(_AvaloniaSchemas, container.AvaloniaSchemas, container);
            AddItems(_AvaloniaResources, container.AvaloniaResources, container);
            AddItems(_AvaloniaStyles, container.AvaloniaStyles, container);
            AddItems(_XamarinSchemas, container.XamarinSchemas, container);
            AddItems(_XamarinResources, container.XamarinResources, container);
            AddItems(_MacroEditorPages, container.MacroEditorPages, container);
            AddItems(_Images, container.Images, container);
            AddItems(_MarkdownItems, container.MarkdownFiles, container);
        }

        /// <summary>
        /// Keeps only each loading result's ConfigEntry for display. ShowItemDetails later finds
        /// the Result again by comparing ConfigEntry with == against the displayed entry.
        /// </summary>
        private void AddItems<TEntry, TResult>(List<TEntry> collection,
            IEnumerable<LoadingResult<TEntry, TResult>> items, PackageImportContainer container)
            where TEntry: PMEntryBase
        {
            AddItems(collection, items.Select(x => x.ConfigEntry), container);
        }

        /// <summary>
        /// The items sequence is enumerated twice, by AddRange and by the loop, so the Select
        /// projection passed in runs twice.
        /// </summary>
        private void AddItems<T>(List<T> collection, IEnumerable<T> items,
            PackageImportContainer container) where T : PMEntryBase
        {
            collection.AddRange(items);
            foreach (var item in items)
            {
                // Indexer assignment rather than Add, so a duplicate entry does not throw. If the
                // same entry appears in container A and then container B, it maps to B.
                _ContainersForEntry[item] = container;
            }
        }

        private void UpdateAllCollections()
        {
            foreach (var view in _CollectionViews)
            {
                view.Refresh();
            }
        }

        [RelayCommand]
        private void Accept()
        {
            InputAccepted?.Invoke(this, YesNoCancelDialogResult.Yes);
        }

        [RelayCommand]
        private void Cancel()
        {
            InputCancelled?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// The entry comes from the view binding. A null entry, or one with no recorded container,
        /// returns without doing anything.
        /// </summary>
        [RelayCommand]
        private void ShowItemDetails(PMEntryBase entry)
        {
            if(entry is null)
                return;

            if (!_ContainersForEntry.TryGetValue(entry, out var container))
                return;

            // Dispatches on the entry's runtime type, and an entry of a type not listed here does
            // nothing. Overload resolution on each Result's static type picks which ShowDetailView
            // method runs.
            switch (entry)
            {
                case PMmacroEntry:
                    // FirstOrDefault with ?.Result yields null when no loading result matches, and
                    // every ShowDetailView overload returns early on null.
                    ShowDetailView(container.Macros.FirstOrDefault(x => x.ConfigEntry == entry)?.Result);
                    break;
                case PMmacroTemplateEntry:
                    ShowDetailView(container.MacroTemplates.FirstOrDefault(x => x.ConfigEntry == entry)?.Result);
                    break;
                case PMallgMacroCodeEntry:
                    ShowDetailView(container.CommonMacroCode.FirstOrDefault(x => x.ConfigEntry == entry)?.Result);
                    break;
                case PMxamlEntry:
                    ShowDetailView(container.WpfSchemas.FirstOrDefault(x => x.ConfigEntry == entry)?.Result);
                    break;
                case PMxamlStyleEntry:
                    ShowDetailView(container.WpfResources.FirstOrDefault(x => x.ConfigEntry == entry)?.Result);
                    break;
                case PMAvaloniaSchemaEntry:
                    ShowDetailView(container.AvaloniaSchemas.FirstOrDefault(x => x.ConfigEntry == entry)?.Result);
                    break;
                case PMAvaloniaResourceEntry:
                    ShowDetailView(container.AvaloniaResources.FirstOrDefault(x => x.ConfigEntry == entry)?.Result);
                    break;
                case PMAvaloniaStyleEntry:
                    ShowDetailView(container.AvaloniaStyles.FirstOrDefault(x => x.ConfigEntry == entry)?.Result);
                    break;
                case PMxamarinEntry:
                    ShowDetailView(container.XamarinSchemas.FirstOrDefault(x => x.ConfigEntry == entry)?.Result);
                    break;
                case PMxamarinStyleEntry:
                    ShowDetailView(container.XamarinResources.FirstOrDefault(x => x.ConfigEntry == entry)?.Result);
                    break;
                case PMimageEntry:
                    ShowDetailView(container.Images.FirstOrDefault(x => x.ConfigEntry == entry)?.Result);
                    break;
                case PMmacroEditorPageEntry:
                    ShowDetailView(container.MacroEditorPages.FirstOrDefault(x => x.ConfigEntry == entry)?.Result);
                    break;
                case PMMarkdownEntry:
                    ShowDetailView(container.MarkdownFiles.FirstOrDefault(x => x.ConfigEntry == entry)?.Result);
                    break;

            }
        }

        /// <summary>
        /// Hands the changeable item to whatever listens for ShowDetailViewMessage on the inherited
        /// messenger.
        /// </summary>
        private void ShowDetailView(IDevOpsChangeable? item)
        {
            if (item is null)
                return;

            _Messenger.Send(new ShowDetailViewMessage(item));
        }

        /// <summary>
        /// Editor page exports are shown as text, the JSON form of ItemCache titled with the page
        /// name.
        /// </summary>
        private void ShowDetailView(PelroVan.WPF.MacroEditorV2.Models.EditorPageExport? item)
        {
            if (item is null)
                return;

            var title = item.PageInformation.Name;
            string content;
            // Only serialization is inside the try. On failure the error goes to trace output and
            // a placeholder text is shown, so the detail message is still sent.
            try
            {
                content = Newtonsoft.Json.JsonConvert.SerializeObject(item.ItemCache);
            } catch(Exception e)
            {
                System.Diagnostics.Trace.TraceError(e.ToString());
                content = "Failed to serialize content";
            }

            _Messenger.Send(new ShowTextDetailMessage()
            {
                Name = title,
                Content = content
            });
        }

        /// <summary>
        /// Markdown is shown as its raw content with the file name as title, without serialization.
        /// </summary>
        private void ShowDetailView(SiMon_Common.Models.MarkdownEntry? item)
        {
            if (item is null)
                return;

            var title = item.FileName;
            var content = item.Content;

            _Messenger.Send(new ShowTextDetailMessage()
            {
                Name = title,
                Content = content
            });
        }

        /// <summary>
        /// Shared predicate for every filtered view. A non-entry item is hidden, and an empty or
        /// whitespace filter shows all entries. Otherwise the entry's sname must contain the text
        /// ignoring case, so the filter "temp" matches "MyTemplate".
        /// </summary>
        private bool ItemFilter(object item)
        {
            if (item is not PMEntryBase entry)
                return false;
            if (string.IsNullOrWhiteSpace(StringFilter))
                return true;
            return entry.sname.Contains(StringFilter, StringComparison.InvariantCultureIgnoreCase);
        }
    }
}
