/*
 * Backs a WPF package-builder screen. It turns the cached macros, macro templates and XAML schemas
 * into five selectable lists, each filtered by its own text. The user picks items, enters resource
 * text, markdown and dependencies, and everything is handed to an IPackageProjectCreator.
 * UpdateCacheContent is the hub: it drops the global resource schemas, sorts the rest into WPF,
 * Xamarin and Avalonia groups, and rejects items whose identifiers fail the class- or file-name
 * checks. It can also remove items already found in stored packages, then rebuilds the five
 * backing lists while keeping earlier checkbox states. CreatePackage snapshots the bound
 * properties, collects the selected items with their export options into a PackageExportContainer,
 * and streams progress into ProgressItems on the UI dispatcher.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Packages;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.FileBuilder;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.PackageStorage;
using SiMon_Common.Packages.Services;
using SiMon_Common.ReturnValues;
using SiMon_Common.Utility;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using SiMon_Logging;

namespace RenreNo.WPF.ViewModels;

public partial class PackageBuilderViewModel : DevOpsViewModelCacheBase
{
    /// <summary>
    /// Resolves a chosen folder to its SiMon root directory in SetRootDirectory; a null result
    /// means the folder is used as a plain target location.
    /// </summary>
    private readonly ISimonRootEvaluator _SimonRootEvaluator;
    
    private readonly IPackageProjectCreator _ProjectCreator;
    /// <summary>
    /// Consulted only by FilterOutPackageItems, and only while IgnoreItemsFromOtherPackages is
    /// true, to find identifiers that stored packages already contain.
    /// </summary>
    private readonly IPackageStorageSearch _PackageStorageSearch;
    private readonly IValidItemNameService _ValidItemNameService;
    
    /// <summary>
    /// A schema counts as Xamarin when its sName ends with the suffix below or its tags include
    /// this tag. The suffix test ignores case, so "Button_XM" and "Button_xm" both match.
    /// </summary>
    private const string _XamarinTag = "xamarin";
    private const string _XamarinSchemaIdentifier = "_xm";
    
    /// <summary>
    /// Same pair of tests for Avalonia; GroupSchemasByType tries Xamarin first, so a schema
    /// matching both sets lands in the Xamarin group.
    /// </summary>
    private const string _AvaloniaTag = "avalonia";
    private const string _AvaloniaSchemaIdentifier = "_av";

    /// <summary>
    /// Package dependencies edited through AddDependency and RemoveDependency; CreatePackage copies
    /// this list into the export container. Changes go through the dispatcher because the view
    /// binds to it.
    /// </summary>
    public ObservableCollection<PMdependencyEntry> Dependencies { get; } = new ObservableCollection<PMdependencyEntry>();
    /// <summary>
    /// Progress lines from the last package build; CreatePackage and ResetAll clear it, and the
    /// Progress&lt;T&gt; callback appends to it on the UI thread.
    /// </summary>
    public ObservableCollection<clsDateString> ProgressItems { get; } = new ObservableCollection<clsDateString>();
    /// <summary>
    /// Items rejected by IsIdentifierValidClassAndFileName during the latest UpdateCacheContent;
    /// HasIgnoredItems mirrors whether it has any entries.
    /// </summary>
    public ObservableCollection<InvalidNameItem> InvalidNameCollection { get; } = new ObservableCollection<InvalidNameItem>();
    
    /// <summary>
    /// Extra markdown files for the package; CreatePackage works on a copy, so the PackageInfo
    /// entry it appends never lands in this collection.
    /// </summary>
    public ObservableCollection<MarkdownEntry> MarkdownEntries { get; } = new ObservableCollection<MarkdownEntry>();
    
    /// <summary>
    /// Each [ObservableProperty] field makes the toolkit generate a public property that raises
    /// PropertyChanged; code here reads and writes those properties, not the fields.
    /// </summary>
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _PackageName = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _PackageVersion = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _DependencyName = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _DependencyVersion = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _InfoMarkdown = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _StorageLocation = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _XamlResources = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _AvaloniaResources = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _AvaloniaStyles = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _XamarinResources = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _CommonMacroCode = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private bool _HasMacros;
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private bool _HasMacroTemplates;
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private bool _HasXamlSchemas;
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private bool _HasAvaloniaSchemas;
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private bool _HasXamarinSchemas;
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private bool _HasDependencies;
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private bool _HasIgnoredItems;
    
    /// <summary>
    /// Passed unchanged into ProjectBuilderArguments together with StopOnFirstConflict; this view
    /// model does nothing else with either flag.
    /// </summary>
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private bool _OverwriteExistingFiles = true;

    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private bool _StopOnFirstConflict = false;
    
    /// <summary>
    /// Starts true, so the first UpdateCacheContent already hides items found in other packages;
    /// toggling it triggers OnIgnoreItemsFromOtherPackagesChanged, which rebuilds every list.
    /// </summary>
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private bool _IgnoreItemsFromOtherPackages = true;
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _XamlStringFilter = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _XamarinStringFilter = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _AvaloniaStringFilter = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _MacroStringFilter = "";
    
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private string _MacroTemplateStringFilter = "";

    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private bool _HasProgressReports;
    
    /// <summary>
    /// Set by SetRootDirectory; CreatePackage passes its inverse as
    /// UseTargetLocationToCreateProject, so a non-root folder makes the builder use TargetLocation.
    /// </summary>
    [ObservableProperty]
    [SuppressMessage("ReSharper", "UnusedMember.Local", Justification = "It's a source generator")]
    private bool _StorageLocationIsSiMonDirectory = true;
    
    /// <summary>
    /// Backing lists for the five collection views. They are cleared and refilled in place by
    /// UpdateCacheContent, never replaced, because the views were built over these exact instances.
    /// </summary>
    private readonly List<SelectionHelper> _MacroSelection = new List<SelectionHelper>();
    private readonly List<SelectionHelper> _MacroTemplateSelection = new List<SelectionHelper>();
    private readonly List<SelectionHelper> _XamlSchemaSelection = new List<SelectionHelper>();
    private readonly List<SelectionHelper> _XamarinSchemaSelection = new List<SelectionHelper>();
    private readonly List<SelectionHelper> _AvaloniaSchemaSelection = new List<SelectionHelper>();
    
    /// <summary>
    /// The collection views are created and given their filter delegates before the PropertyChanged
    /// handler is attached, so the handler always finds them set. No list content is loaded here;
    /// UpdateCacheContent fills them.
    /// </summary>
    public PackageBuilderViewModel(DevOpsCache cache,
        ISimonRootEvaluator simonRootEvaluator,
        IPackageProjectCreator projectCreator,
        IValidItemNameService validItemNameService,
        IMessageService messageService,
        ILogger logger,
        IPackageStorageSearch packageStorageSearch) : base(cache, messageService, logger)
    {
        _ProjectCreator = projectCreator;
        _ValidItemNameService = validItemNameService;
        _SimonRootEvaluator = simonRootEvaluator;
        _PackageStorageSearch = packageStorageSearch;

        // Every view is built from its backing list with DisplayIdentifier passed as the property
        // name; the filter is set separately below.
        SelectableMacros = CreateViewSource(_MacroSelection, nameof(SelectionHelper.DisplayIdentifier));
        SelectableMacroTemplates = CreateViewSource(_MacroTemplateSelection, nameof(SelectionHelper.DisplayIdentifier));
        SelectableXamlSchemas = CreateViewSource(_XamlSchemaSelection, nameof(SelectionHelper.DisplayIdentifier));
        SelectableXamarinSchemas = CreateViewSource(_XamarinSchemaSelection, nameof(SelectionHelper.DisplayIdentifier));
        SelectableAvaloniaSchemas = CreateViewSource(_AvaloniaSchemaSelection, nameof(SelectionHelper.DisplayIdentifier));
        
        // Each filter delegate reads its string property when the view evaluates it, so changing
        // the string alone does nothing until Refresh runs.
        SelectableMacros.Filter = MacroFilter;
        SelectableMacroTemplates.Filter = MacroTemplateFilter;
        SelectableXamlSchemas.Filter = XamlFilter;
        SelectableXamarinSchemas.Filter = XamarinFilter;
        SelectableAvaloniaSchemas.Filter = AvaloniaFilter;
        
        // Hooking the instance's own PropertyChanged lets the filter-string properties trigger a
        // refresh without hand-written setters.
        PropertyChanged += PackageBuilderViewModel_PropertyChanged;
    }

    /// <summary>
    /// Splits schemas into three lists by platform. Each schema goes to exactly one list: Xamarin
    /// if it matches, else Avalonia, else WPF. The dictionary always gets all three keys, even when
    /// a list is empty, so UpdateCacheContent can index it without a lookup failure.
    /// </summary>
    private static Dictionary<XamlSchemaType, List<clsSchemaXAML>> GroupSchemasByType(List<clsSchemaXAML> allSchemas)
    {
        Dictionary<XamlSchemaType, List<clsSchemaXAML>> groupedData = new Dictionary<XamlSchemaType, List<clsSchemaXAML>>();
        List<clsSchemaXAML> wpfItems = new List<clsSchemaXAML>();
        List<clsSchemaXAML> xamarinItems = new List<clsSchemaXAML>();
        List<clsSchemaXAML> avaloniaItems = new List<clsSchemaXAML>();
        
        foreach (clsSchemaXAML schema in allSchemas)
        {
            // The tag result is computed once per schema from its bez text and shared by both
            // platform tests.
            TagFinderResult result = TagFinder.GetTagFinderResult(schema.bez);

            // The Xamarin test runs first, so a schema that would also pass the Avalonia test is
            // never placed in the Avalonia list.
            if (IsXamarinSchema(schema, result))
            {
                xamarinItems.Add(schema);
                continue;
            }
            if (IsAvaloniaSchema(schema, result))
            {
                avaloniaItems.Add(schema);
                continue;
            }
            
            wpfItems.Add(schema);
        }
        
        groupedData.Add(XamlSchemaType.WPFXamlSchema, wpfItems);
        groupedData.Add(XamlSchemaType.XamarinXamlSchema, xamarinItems);
        groupedData.Add(XamlSchemaType.AvaloniaXamlSchema, avaloniaItems);

        return groupedData;
    }
    
    private static bool IsXamarinSchema(clsSchemaXAML schema, TagFinderResult tags) =>
        TestSchema(schema, tags, _XamarinSchemaIdentifier, _XamarinTag);
    
    private static bool IsAvaloniaSchema(clsSchemaXAML schema, TagFinderResult tags) =>
        TestSchema(schema, tags, _AvaloniaSchemaIdentifier, _AvaloniaTag);
    
    /// <summary>
    /// True when the name ends with the suffix, ignoring case, or when the tag result reports the
    /// tag. Example: sName "Card_av" passes the Avalonia test through the suffix alone, whatever
    /// its tags.
    /// </summary>
    private static bool TestSchema(clsSchemaXAML schema, TagFinderResult tags, string nameIdentifier, string itemTag)
    {
        string schemaName = schema.sName;
        if (schemaName.EndsWith(nameIdentifier, StringComparison.InvariantCultureIgnoreCase)) return true;
        if (tags.HasTag(itemTag)) return true;

        return false;
    }

    /// <summary>
    /// Only the five filter strings are handled. Each change re-runs the filter over its own view,
    /// so typing in one search box never re-evaluates the other four lists.
    /// </summary>
    private void PackageBuilderViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        switch (e.PropertyName)
        {
            case nameof(MacroStringFilter):
                SelectableMacros?.Refresh();
                break;
            case nameof(MacroTemplateStringFilter):
                SelectableMacroTemplates?.Refresh();
                break;
            case nameof(XamlStringFilter):
                SelectableXamlSchemas?.Refresh();
                break;
            case nameof(XamarinStringFilter):
                SelectableXamarinSchemas?.Refresh();
                break;
            case nameof(AvaloniaStringFilter):
                SelectableAvaloniaSchemas?.Refresh();
                break;
        }
    }

    /// <summary>
    /// Generated partial hook that runs whenever IgnoreItemsFromOtherPackages changes, so toggling
    /// it re-runs the whole list rebuild, including the package storage search.
    /// </summary>
    async partial void OnIgnoreItemsFromOtherPackagesChanged(bool value)
    {
        await UpdateCacheContent();
    }
    
    /// <summary>
    /// These expression-bodied properties build a new command object on every read. Each
    /// can-execute delegate returns true, so the commands are never disabled.
    /// </summary>
    public IAsyncRelayCommand SelectAllMacrosCommand => new AsyncRelayCommand(SelectAllMacros, () => true);
    public IAsyncRelayCommand SelectAllMacroTemplatesCommand => new AsyncRelayCommand(SelectAllMacroTemplates, () => true);
    public IAsyncRelayCommand SelectAllXamlSchemasCommand => new AsyncRelayCommand(SelectAllXamlSchemas, () => true);
    public IAsyncRelayCommand SelectAllXamarinSchemasCommand => new AsyncRelayCommand(SelectAllXamarinSchemas, () => true);
    public IAsyncRelayCommand SelectAllAvaloniaSchemasCommand => new AsyncRelayCommand(SelectAllAvaloniaSchemas, () => true);
    public IAsyncRelayCommand ResetAllCommand => new AsyncRelayCommand(ResetAll, () => true);
    
    public IAsyncRelayCommand ResetMacroSelectionCommand => new AsyncRelayCommand(ResetMacroSelection, () => true);
    public IAsyncRelayCommand ResetMacroTemplateSelectionCommand => new AsyncRelayCommand(ResetMacroTemplateSelection, () => true);
    public IAsyncRelayCommand ResetXamlSchemaSelectionCommand => new AsyncRelayCommand(ResetXamlSchemaSelection, () => true);
    public IAsyncRelayCommand ResetXamarinSchemaSelectionCommand => new AsyncRelayCommand(ResetXamarinSchemaSelection, () => true);
    public IAsyncRelayCommand ResetAvaloniaSchemaSelectionCommand => new AsyncRelayCommand(ResetAvaloniaSchemaSelection, () => true);
    
    public IAsyncRelayCommand AddDependencyCommand => new AsyncRelayCommand(AddDependency, () => true);
    public IAsyncRelayCommand UpdateCacheContentCommand => new AsyncRelayCommand(UpdateCacheContent, () => true);
    public IAsyncRelayCommand CreatePackageCommand => new AsyncRelayCommand(CreatePackage, () => true);
    
    public IAsyncRelayCommand SetRootDirectoryCommand => new AsyncRelayCommand(SetRootDirectory, () => true);
    
    /// <summary>
    /// Takes the dependency row as its parameter; a null parameter makes RemoveDependency return
    /// without doing anything.
    /// </summary>
    public IAsyncRelayCommand RemoveDependencyCommand => new AsyncRelayCommand<PMdependencyEntry>(RemoveDependency, _ => true);
    
    /// <summary>
    /// The command parameter is the view Type to show; a null Type is ignored.
    /// </summary>
    public IAsyncRelayCommand ShowContentAsWindowCommand => new AsyncRelayCommand<Type>(ShowResourceContentAsWindow, _ => true);

    /// <summary>
    /// Get the <see cref="ICollectionView"/> for the selectable <see cref="clsMacro"/> items
    /// </summary>
    public ICollectionView SelectableMacros { get; }
    
    /// <summary>
    /// Get the <see cref="ICollectionView"/> for the selectable <see cref="clsMacroVorlage"/> items
    /// </summary>
    public ICollectionView SelectableMacroTemplates { get; }
    
    /// <summary>
    /// Get the <see cref="ICollectionView"/> for the wpf/xaml <see cref="clsSchemaXAML"/> items
    /// </summary>
    public ICollectionView SelectableXamlSchemas { get; }
    
    /// <summary>
    /// Get the <see cref="ICollectionView"/> for the xamarin/xaml <see cref="clsSchemaXAML"/> items
    /// </summary>
    public ICollectionView SelectableXamarinSchemas { get; }
    
    /// <summary>
    /// Get the <see cref="ICollectionView"/> for the avalonia/xaml <see cref="clsSchemaXAML"/> items
    /// </summary>
    public ICollectionView SelectableAvaloniaSchemas { get; }
    
    /// <summary>
    /// Builds the package from the current screen state. It clears old progress, snapshots every
    /// bound value into locals, checks the output directory, and collects selected items per kind.
    /// Everything is packed into a PackageExportContainer and sent to the project creator with
    /// progress routed to ProgressItems. It ends with a toast for either outcome.
    /// </summary>
    private async Task CreatePackage()
    {
        // Awaited so the old progress lines are gone before any new progress report can be
        // appended.
        await Application.Current.Dispatcher.InvokeAsync(() => ProgressItems.Clear());

        // The values are copied before the long await below, so later edits in the UI cannot
        // change what this run builds.
        string packageName = PackageName;
        string packageVersion = PackageVersion;
        string location = StorageLocation;
        string commonMacroCode = CommonMacroCode;
        string xamlResources = XamlResources;
        string xamarinResources = XamarinResources;
        string avaloniaResources = AvaloniaResources;
        string avaloniaStyles = AvaloniaStyles;
        string infoMarkdown = InfoMarkdown;
        bool storageLocationIsSiMonDirectory = StorageLocationIsSiMonDirectory;

        // A blank path or a folder that does not exist stops the build with a toast before any
        // container is assembled.
        if (string.IsNullOrWhiteSpace(location) ||
            !Directory.Exists(location))
        {
            await ShowToast("Please select an output directory first.");
            return;
        }
        
        // Each call keeps only checked helpers whose Item is of the requested type; unchecked or
        // mismatched entries are dropped.
        List<PackageItem<clsMacro>> selectedMacros = GetSelectedItems<clsMacro>(_MacroSelection);
        List<PackageItem<clsMacroVorlage>> selectedMacroTemplates = GetSelectedItems<clsMacroVorlage>(_MacroTemplateSelection);
        
        List<PackageItem<clsSchemaXAML>> selectedWpfSchemas = GetSelectedItems<clsSchemaXAML>(_XamlSchemaSelection);
        List<PackageItem<clsSchemaXAML>> selectedXamarinSchemas = GetSelectedItems<clsSchemaXAML>(_XamarinSchemaSelection);
        List<PackageItem<clsSchemaXAML>> selectedAvaloniaSchemas = GetSelectedItems<clsSchemaXAML>(_AvaloniaSchemaSelection);

        List<MarkdownEntry> markdownEntries = MarkdownEntries.ToList();
        // A non-blank InfoMarkdown becomes one more visible entry named "PackageInfo"; a blank one
        // adds nothing.
        if (!string.IsNullOrWhiteSpace(infoMarkdown))
            markdownEntries.Add(new MarkdownEntry{FileName = "PackageInfo", Content = infoMarkdown, IsVisibleToUser = true});
        
        // Every markdown entry is exported with ExportItemOptions.Default, unlike the selected
        // items, which carry their own DontOverwrite choice.
        IEnumerable<PackageItem<MarkdownEntry>> markdowns = markdownEntries.Select(x => new PackageItem<MarkdownEntry>(x, ExportItemOptions.Default));
        List<PMdependencyEntry> dependencies = Dependencies.ToList();
        
        PackageExportContainer container = new PackageExportContainer();
        container.SetPackageName(packageName);
        container.SetPackageVersion(packageVersion);
        container.AddMarkdowns(markdowns);
        container.AddMacros(selectedMacros);
        container.AddMacroTemplates(selectedMacroTemplates);
        // Resource and common-code text is passed together with the package name; whether empty
        // text produces a file is left to the container.
        container.AddCommonMacroCode(packageName, commonMacroCode);
        container.AddXamlSchemas(selectedWpfSchemas);
        container.AddXamarinSchemas(selectedXamarinSchemas);
        container.AddAvaloniaSchemas(selectedAvaloniaSchemas);
        container.AddXamlResource(packageName, xamlResources);
        container.AddXamarinResource(packageName, xamarinResources);
        container.AddAvaloniaResource(packageName, avaloniaResources);
        container.AddAvaloniaStyle(packageName, avaloniaStyles);
        container.AddDependencies(dependencies);

        // Progress<T> posts each report to the synchronization context it was created on, and the
        // Dispatcher.Invoke inside also marshals the add to the UI thread. HasProgressReports
        // becomes true on the first report.
        Progress<clsDateString> progress = new Progress<clsDateString>(
            message =>
            {
                Application.Current.Dispatcher.Invoke(() =>
                {
                    ProgressItems.Add(message);
                    HasProgressReports = true;
                });
            });

        // The same chosen directory serves as both SimonRootDirectory and TargetLocation;
        // UseTargetLocationToCreateProject tells the builder which role applies.
        ProjectBuilderArguments projectBuilderArguments = new ProjectBuilderArguments
        {
            PackageName = packageName,
            SimonRootDirectory = location,
            UseTargetLocationToCreateProject = !storageLocationIsSiMonDirectory,
            TargetLocation = location,
            OverwriteExistingFiles = OverwriteExistingFiles,
            StopOnFirstConflict = StopOnFirstConflict,
            Progress = progress
        };
        PackageCreatorResults creatorResults = await _ProjectCreator.Create(container, projectBuilderArguments);

        // TryPickT0 succeeds only for the FileCreatorResults case; for the error list, a toast
        // points the user to the progress lines for details.
        if (!creatorResults.TryPickT0(out FileCreatorResults results, out List<Error<ErrorData>> errors))
        {
            await ShowToast("Something went wrong while creating the package. See the progress for more detail");
            return;
        }
        
        await ShowToast("Created package");
    }
    
    /// <summary>
    /// Converts checked helpers into export items. The checkbox state IsAdditionalOption1Set
    /// becomes ExportItemOptions.DontOverwrite. Example: two checked macros, one with that option
    /// set, give two PackageItems, of which only one has DontOverwrite true.
    /// </summary>
    private static List<PackageItem<TPackageFileItem>> GetSelectedItems<TPackageFileItem>(List<SelectionHelper> helperItems) where TPackageFileItem : class
    {
        List<PackageItem<TPackageFileItem>> selectedItems = new List<PackageItem<TPackageFileItem>>();
        IEnumerable<SelectionHelper> items = helperItems.Where(x => x.IsSelected && x.Item is TPackageFileItem);
        
        foreach (SelectionHelper item in items)
        {
            // The Where clause has already checked the type; this pattern only yields the typed
            // variable, and the continue covers items whose type does not match.
            if (item.Item is not TPackageFileItem typedItem)
                continue;
            
            ExportItemOptions exportOptions = new ExportItemOptions
            {
                DontOverwrite = item.IsAdditionalOption1Set,
            };
                    
            selectedItems.Add(new PackageItem<TPackageFileItem>(typedItem, exportOptions));
        }
        
        return selectedItems;
    }
    
    /// <summary>
    /// Checks only the items the view currently shows, because enumerating the view yields items
    /// that pass its filter. Example: with the filter "btn" showing 3 of 10 macros, just those 3
    /// become selected and the other 7 keep their state.
    /// </summary>
    private async Task SelectAllMacros()
    {
        List<SelectionHelper>? items = _MacroSelection;
        if (items is null || items.Count == 0)
            return;
        
        ICollectionView? view = SelectableMacros;
        if (view is null)
            return;

        // The filtered items are copied to a list before their IsSelected flags change, so the
        // loop does not enumerate the view while it is being altered.
        List<SelectionHelper> filteredItems = view.OfType<SelectionHelper>().ToList();
        
        foreach (SelectionHelper item in filteredItems)
            item.IsSelected = true;
        
        // Refresh re-runs the view so bound rows show the new checkbox state.
        view?.Refresh();
        
        await Task.CompletedTask;
    }
    
    /// <summary>
    /// Same filtered select-all as SelectAllMacros, applied to the macro template view.
    /// </summary>
    private async Task SelectAllMacroTemplates()
    {
        List<SelectionHelper>? items = _MacroTemplateSelection;
        if (items is null || items.Count == 0)
            return;
        
        ICollectionView? view = SelectableMacroTemplates;
        if (view is null)
            return;

        List<SelectionHelper> filteredItems = view.OfType<SelectionHelper>().ToList();
        
        foreach (SelectionHelper item in filteredItems)
            item.IsSelected = true;
        
        view?.Refresh();
        
        await Task.CompletedTask;
    }

    /// <summary>
    /// Same filtered select-all, applied to the WPF schema view.
    /// </summary>
    private async Task SelectAllXamlSchemas()
    {
        List<SelectionHelper>? items = _XamlSchemaSelection;
        if (items is null || items.Count == 0)
            return;
        
        ICollectionView? view = SelectableXamlSchemas;
        if (view is null)
            return;

        List<SelectionHelper> filteredItems = view.OfType<SelectionHelper>().ToList();
        
        foreach (SelectionHelper item in filteredItems)
            item.IsSelected = true;
        
        view?.Refresh();
        
        await Task.CompletedTask;
    }
    
    /// <summary>
    /// Same filtered select-all, applied to the Xamarin schema view.
    /// </summary>
    private async Task SelectAllXamarinSchemas()
    {
        List<SelectionHelper>? items = _XamarinSchemaSelection;
        if (items is null || items.Count == 0)
            return;
        
        ICollectionView? view = SelectableXamarinSchemas;
        if (view is null)
            return;

        List<SelectionHelper> filteredItems = view.OfType<SelectionHelper>().ToList();
        
        foreach (SelectionHelper item in filteredItems)
            item.IsSelected = true;
        
        view?.Refresh();
        
        await Task.CompletedTask;
    }
    
    /// <summary>
    /// Same filtered select-all, applied to the Avalonia schema view.
    /// </summary>
    private async Task SelectAllAvaloniaSchemas()
    {
        List<SelectionHelper>? items = _AvaloniaSchemaSelection;
        if (items is null || items.Count == 0)
            return;
        
        ICollectionView? view = SelectableAvaloniaSchemas;
        if (view is null)
            return;

        List<SelectionHelper> filteredItems = view.OfType<SelectionHelper>().ToList();
        
        foreach (SelectionHelper item in filteredItems)
            item.IsSelected = true;
        
        view?.Refresh();
        
        await Task.CompletedTask;
    }
    
    /// <summary>
    /// Clears the package text fields, unchecks all five lists, and empties markdown, dependencies
    /// and progress. StorageLocation, the dependency input fields and the option flags keep their
    /// values. The backing lists keep their items; only the selection is reset.
    /// </summary>
    private async Task ResetAll()
    {
        PackageName = "";
        PackageVersion = "";
        CommonMacroCode = "";
        XamlResources = "";
        XamarinResources = "";
        AvaloniaResources = "";
        AvaloniaStyles = "";
        InfoMarkdown = "";

        await ResetMacroSelection();
        await ResetMacroTemplateSelection();
        await ResetXamlSchemaSelection();
        await ResetXamarinSchemaSelection();
        await ResetAvaloniaSchemaSelection();
        MarkdownEntries.Clear();
        
        // Dependencies and ProgressItems are cleared on the dispatcher thread, and
        // HasProgressReports is reset with them.
        await Application.Current.Dispatcher.InvokeAsync(() =>
        {
            Dependencies.Clear();
            ProgressItems.Clear();
            HasProgressReports = false;
        });
    }
    
    /// <summary>
    /// Unlike select-all, this unchecks every item in the backing list, including items hidden by
    /// the current filter.
    /// </summary>
    private async Task ResetMacroSelection()
    {
        foreach (SelectionHelper item in _MacroSelection)
            item.IsSelected = false;
        
        SelectableMacros?.Refresh();
        await Task.CompletedTask;
    }
    
    /// <summary>
    /// Unchecks every macro template, hidden or visible, then refreshes the view.
    /// </summary>
    private async Task ResetMacroTemplateSelection()
    {
        foreach (SelectionHelper item in _MacroTemplateSelection)
            item.IsSelected = false;
        
        SelectableMacroTemplates?.Refresh();
        await Task.CompletedTask;
    }
    
    /// <summary>
    /// Unchecks every WPF schema, hidden or visible, then refreshes the view.
    /// </summary>
    private async Task ResetXamlSchemaSelection()
    {
        foreach (SelectionHelper item in _XamlSchemaSelection)
            item.IsSelected = false;
        
        SelectableXamlSchemas?.Refresh();
        await Task.CompletedTask;
    }
    
    /// <summary>
    /// Unchecks every Xamarin schema, hidden or visible, then refreshes the view.
    /// </summary>
    private async Task ResetXamarinSchemaSelection()
    {
        foreach (SelectionHelper item in _XamarinSchemaSelection)
            item.IsSelected = false;
        
        SelectableXamarinSchemas?.Refresh();
        await Task.CompletedTask;
    }

    /// <summary>
    /// Unchecks every Avalonia schema, hidden or visible, then refreshes the view.
    /// </summary>
    private async Task ResetAvaloniaSchemaSelection()
    {
        foreach (SelectionHelper item in _AvaloniaSchemaSelection)
            item.IsSelected = false;
        
        SelectableAvaloniaSchemas?.Refresh();
        await Task.CompletedTask;
    }

    /// <summary>
    /// Dispatcher.Invoke is synchronous, so the collection is empty before UpdateCacheContent
    /// starts validating names and adding new entries.
    /// </summary>
    private void ResetInvalidNameCollection()
    {
        Application.Current.Dispatcher.Invoke(() =>
        {
            InvalidNameCollection.Clear();
            HasIgnoredItems = false;
        });
    }
    
    /// <summary>
    /// Removes the four global resource and style schemas from the working list by exact,
    /// case-sensitive name, so they never appear as selectable schemas. The list is changed in
    /// place.
    /// </summary>
    private void RemoveGlobalSchemas(List<clsSchemaXAML> xamls)
    {
        RemoveSchema("_GlobalResources");
        RemoveSchema("_GlobalResources_Xamarin");
        RemoveSchema("_GlobalResources_Avalonia");
        RemoveSchema("_GlobalStyles_Avalonia");

        return;
        
        void RemoveSchema(string schemaName)
        {
            if (!xamls.Any(x => x.sName.Equals(schemaName)))
                return;
            
            xamls.RemoveAll(x => x.sName.Equals(schemaName));
        }
    }
    
    /// <summary>
    /// Rebuilds all five selectable lists from the cache. Global schemas are dropped and schemas
    /// are grouped by platform. Items with invalid names are rejected and recorded, and, if
    /// enabled, items already found in other packages are removed. The backing lists are then
    /// refilled, the Has* flags set, earlier checkbox states restored by identifier, and the views
    /// refreshed.
    /// </summary>
    private async Task UpdateCacheContent()
    {
        // Every cached item gets a fresh, unchecked helper; earlier selections are carried over
        // later by ReApplyProgress.
        IEnumerable<SelectionHelper> macros = _Cache.CachedMacros.Select(x => new SelectionHelper(x, false));
        IEnumerable<SelectionHelper> templates = _Cache.CachedMacroVorlagen.Select(x => new SelectionHelper(x, false));
        
        // The cached schemas are copied to a list so that RemoveGlobalSchemas can remove entries
        // without touching the cache.
        List<clsSchemaXAML> allXamls = _Cache.CachedSchemaXAML.ToList();
        RemoveGlobalSchemas(allXamls);
        
        Dictionary<XamlSchemaType, List<clsSchemaXAML>> groupedXamls = GroupSchemasByType(allXamls);
        
        IEnumerable<SelectionHelper> wpfXamls = groupedXamls[XamlSchemaType.WPFXamlSchema].Select(MapXaml);
        IEnumerable<SelectionHelper> xamarinXamls = groupedXamls[XamlSchemaType.XamarinXamlSchema].Select(MapXaml);
        IEnumerable<SelectionHelper> avaloniaXamls = groupedXamls[XamlSchemaType.AvaloniaXamlSchema].Select(MapXaml);

        // Runs before any of the deferred name filters below are enumerated, so name errors from
        // the previous refresh do not accumulate.
        ResetInvalidNameCollection();
        
        // These Where clauses are deferred; the name checks, and their additions to
        // InvalidNameCollection, happen when the sequences are enumerated further down.
        IEnumerable<SelectionHelper> filteredMacros = macros.Where(x => IsIdentifierValidClassAndFileName(x.Item, DevOpsSaveType.Macros));
        IEnumerable<SelectionHelper> filteredMacroTemplates = templates.Where(x => IsIdentifierValidClassAndFileName(x.Item, DevOpsSaveType.MacroTemplates));

        IEnumerable<SelectionHelper> filteredWpfXamls = wpfXamls.Where(x => IsIdentifierValidClassAndFileName(x.Item, DevOpsSaveType.XAML));
        IEnumerable<SelectionHelper> filteredXamarinXamls = xamarinXamls.Where(x => IsIdentifierValidClassAndFileName(x.Item, DevOpsSaveType.XAML));
        IEnumerable<SelectionHelper> filteredAvaloniaXamls = avaloniaXamls.Where(x => IsIdentifierValidClassAndFileName(x.Item, DevOpsSaveType.XAML));
        
        // When enabled, each sequence is replaced by a materialized list of items that no stored
        // package contains. A failed search yields an empty sequence for that kind.
        if (IgnoreItemsFromOtherPackages)
        {
            filteredMacros = await FilterOutPackageItems(filteredMacros, PackageContentType.Macro);
            filteredMacroTemplates = await FilterOutPackageItems(filteredMacroTemplates, PackageContentType.MacroTemplate);
        
            filteredWpfXamls = await FilterOutPackageItems(filteredWpfXamls, PackageContentType.WpfSchema);
            filteredXamarinXamls = await FilterOutPackageItems(filteredXamarinXamls, PackageContentType.XamarinSchema);
            filteredAvaloniaXamls = await FilterOutPackageItems(filteredAvaloniaXamls, PackageContentType.AvaloniaSchema);
        }
        
        // The old helpers are snapshotted before the lists are cleared, because their IsSelected
        // flags are the only record of what the user had checked.
        List<SelectionHelper> previousMacroSelection = _MacroSelection.ToList();
        List<SelectionHelper> previousMacroTemplateSelection = _MacroTemplateSelection.ToList();
        List<SelectionHelper> previousXamlSchemaSelection = _XamlSchemaSelection.ToList();
        List<SelectionHelper> previousXamarinSchemaSelection = _XamarinSchemaSelection.ToList();
        List<SelectionHelper> previousAvaloniaSchemaSelection = _AvaloniaSchemaSelection.ToList();

        // The lists are refilled in place so that the collection views built over them in the
        // constructor keep working.
        _MacroSelection.Clear();
        _MacroSelection.AddRange(filteredMacros);
        
        _MacroTemplateSelection.Clear();
        _MacroTemplateSelection.AddRange(filteredMacroTemplates);
        
        _XamlSchemaSelection.Clear();
        _XamlSchemaSelection.AddRange(filteredWpfXamls);
        
        _XamarinSchemaSelection.Clear();
        _XamarinSchemaSelection.AddRange(filteredXamarinXamls);
        
        _AvaloniaSchemaSelection.Clear();
        _AvaloniaSchemaSelection.AddRange(filteredAvaloniaXamls);

        HasMacros = filteredMacros.Any();
        HasMacroTemplates = filteredMacroTemplates.Any();
        HasXamlSchemas = filteredWpfXamls.Any();
        HasXamarinSchemas = filteredXamarinXamls.Any();
        HasAvaloniaSchemas = filteredAvaloniaXamls.Any();
        HasIgnoredItems = InvalidNameCollection.Any();
        
        // Checkbox states are restored only after the new helpers are in place; the views are
        // refreshed afterwards so the restored states show.
        ReApplyProgress(previousMacroSelection, _MacroSelection);
        ReApplyProgress(previousMacroTemplateSelection, _MacroTemplateSelection);
        ReApplyProgress(previousXamlSchemaSelection, _XamlSchemaSelection);
        ReApplyProgress(previousXamarinSchemaSelection, _XamarinSchemaSelection);
        ReApplyProgress(previousAvaloniaSchemaSelection, _AvaloniaSchemaSelection);
        
        SelectableMacros?.Refresh();
        SelectableMacroTemplates?.Refresh();
        SelectableXamlSchemas?.Refresh();
        SelectableXamarinSchemas?.Refresh();
        SelectableAvaloniaSchemas?.Refresh();
        
        await Task.CompletedTask;
    }
    
    /// <summary>
    /// Lets the user choose a folder and stores either its SiMon root or the folder itself as
    /// StorageLocation. Cancelling, or getting no path back, leaves the current location unchanged.
    /// </summary>
    private async Task SetRootDirectory()
    {
        List<string>? directories = await GetDirectoryPathInput(false);
        if (directories is null || directories.Count == 0)
            return;
        
        // Only the first returned path is used.
        string rootDirectory = directories[0];
        DirectoryInfo? simonRootDirectory = _SimonRootEvaluator.FindSimonRootDirectory(new DirectoryInfo(rootDirectory));
        if (simonRootDirectory is null)
        {
            StorageLocationIsSiMonDirectory = false;
            StorageLocation = rootDirectory;
            return;
        }
        
        // When a root is found, the stored location is the root's full path, not necessarily the
        // folder the user chose.
        StorageLocationIsSiMonDirectory = true;
        StorageLocation = simonRootDirectory.FullName;
    }
    
    /// <summary>
    /// Adds a dependency, or updates the version of an existing one. Names are matched without
    /// regard to case after trimming. Example: with "Core" 1.0 present, entering " core " and "2.0"
    /// changes that entry's version to 2.0 instead of adding a second row.
    /// </summary>
    private async Task AddDependency()
    {
        string dependencyName = DependencyName;
        string dependencyVersion = DependencyVersion;

        // The checks read the properties, not the locals; both hold the same values at this point.
        if (string.IsNullOrWhiteSpace(DependencyName))
        {
            await _MessageService.SendToastMessage("Dependency must have a valid name");
            return;
        }
        
        if (string.IsNullOrWhiteSpace(DependencyVersion))
        {
            await _MessageService.SendToastMessage("Dependency must have a valid version");
            return;
        }

        dependencyName = dependencyName.Trim();
        dependencyVersion = dependencyVersion.Trim();
        
        PMdependencyEntry? similarDependency = Dependencies.FirstOrDefault(x => string.Equals(dependencyName, x.package, StringComparison.OrdinalIgnoreCase));
        if (similarDependency is not null)
        {
            // The existing entry is changed in place; this path neither adds a row nor changes
            // HasDependencies.
            similarDependency.version = dependencyVersion;
            await ShowToast($"Updated dependency version of package {dependencyName} to {dependencyVersion}");
            return;
        }
        
        PMdependencyEntry entry = new PMdependencyEntry
        {
            package = dependencyName,
            version = dependencyVersion
        };
        
        // The add runs on the dispatcher, and HasDependencies is set once it has completed.
        await Application.Current.Dispatcher.InvokeAsync(() => Dependencies.Add(entry));
        HasDependencies = true;
    }
    
    /// <summary>
    /// Removes the given row on the UI thread and then recomputes HasDependencies, so removing the
    /// last row clears the flag.
    /// </summary>
    private async Task RemoveDependency(PMdependencyEntry? item)
    {
        if (item is null)
            return;

        await Application.Current.Dispatcher.InvokeAsync(() => Dependencies.Remove(item));
        HasDependencies = Dependencies.Any();
        await Task.CompletedTask;
    }
    
    /// <summary>
    /// Asks the message service to switch content to the given view type, tagging the request with
    /// this cache's identifier and the label "Resources".
    /// </summary>
    private async Task ShowResourceContentAsWindow(Type? viewType)
    {
        if (viewType is null)
            return;

        string identifier = _Cache.Identifier;
        await _MessageService.SendSwitchContentMessage(identifier, viewType, null, true, "Resources");
    }
    
    #region Filter
    
    /// <summary>
    /// Each of the five filter methods passes its own search string to the shared ItemFilter, read
    /// when the view evaluates the item.
    /// </summary>
    private bool MacroFilter(object item)
    {
        string filterString = MacroStringFilter;
        return ItemFilter(item, filterString);
    }
    
    private bool MacroTemplateFilter(object item)
    {
        string filterString = MacroTemplateStringFilter;
        return ItemFilter(item, filterString);
    }
    
    private bool XamlFilter(object item)
    {
        string filterString = XamlStringFilter;
        return ItemFilter(item, filterString);
    }
    
    private bool XamarinFilter(object item)
    {
        string filterString = XamarinStringFilter;
        return ItemFilter(item, filterString);
    }
    
    private bool AvaloniaFilter(object item)
    {
        string filterString = AvaloniaStringFilter;
        return ItemFilter(item, filterString);
    }

    /// <summary>
    /// Non-helper objects are always hidden; a blank filter shows every helper; otherwise the
    /// identifier must contain the filter text.
    /// </summary>
    private static bool ItemFilter(object item, string filterString)
    {
        if (item is not SelectionHelper typedItem)
            return false;

        if (string.IsNullOrWhiteSpace(filterString))
            return true;
        
        return DoesIdentifierContainsFilterString(typedItem, filterString);
    }
    
    /// <summary>
    /// The match ignores case. Example: the filter "btn" keeps "MyBtnStyle" but hides "Label". An
    /// item with a blank identifier is hidden whenever a filter is set.
    /// </summary>
    private static bool DoesIdentifierContainsFilterString(SelectionHelper helperItem, string filterString)
    {
        if (helperItem is null)
            return false;
        
        string identifier = helperItem.Item.GetIdentifier();
        if (string.IsNullOrWhiteSpace(identifier))
            return false;
        
        return identifier.Contains(filterString, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Returns true only when the identifier passes both the class-name check and then the
    /// file-name check. On the first failing check the item is optionally recorded in
    /// InvalidNameCollection with its save type, and it is then excluded from the selectable lists.
    /// </summary>
    private bool IsIdentifierValidClassAndFileName(IDevOpsChangeable item, DevOpsSaveType saveType, bool addToInvalidNameCollection = true)
    {
        if (item is null)
            return false;

        string identifier = item.GetIdentifier();
        bool validClassname = _ValidItemNameService.IsValidClassName(identifier);
        if (!validClassname)
        {
            if (addToInvalidNameCollection)
            {
                InvalidNameItem collectionItem = new InvalidNameItem(item, saveType, InvalidNameType.Classname);
                // Invoke is synchronous, so the entry is in the collection before
                // UpdateCacheContent reads InvalidNameCollection to set HasIgnoredItems.
                Application.Current.Dispatcher.Invoke(() => InvalidNameCollection.Add(collectionItem));
            }
            
            return false;
        }
        
        bool validFilename = _ValidItemNameService.IsValidFileName(identifier);
        if (!validFilename)
        {
            if (addToInvalidNameCollection)
            {
                InvalidNameItem collectionItem = new InvalidNameItem(item, saveType, InvalidNameType.Classname);
                Application.Current.Dispatcher.Invoke(() => InvalidNameCollection.Add(collectionItem));
            }
            
            return false;
        }

        return true;
    }
    
    #endregion
    
    /// <summary>
    /// Searches stored packages for the given identifiers and returns only the items whose
    /// identifier was not found. Duplicates are collapsed first: DistinctBy keeps the first helper
    /// for each identifier. Example: items A, B, A2 where A2 shares A's identifier, with B found in
    /// a package, return just A. On a failed search the error is logged and an empty sequence is
    /// returned.
    /// </summary>
    private async Task<IEnumerable<SelectionHelper>> FilterOutPackageItems(IEnumerable<SelectionHelper> items, PackageContentType contentType)
    {
        Dictionary<string, SelectionHelper> itemsByIdentifiers = items.DistinctBy(x => x.Item.GetIdentifier()).ToDictionary(x => x.Item.GetIdentifier(), x => x);
        Dictionary<string, SelectionHelper>.KeyCollection identifiers = itemsByIdentifiers.Keys;
        
        PackageStorageSearchResults searchResults = await _PackageStorageSearch.SearchPackagesForIdentifiers(identifiers, contentType);
        if (!searchResults.TryPickT0(out List<FoundPackageResult> foundItems, out Error<ErrorData> error))
        {
            _Logger.LogError(new Exception(error.ToDialogString()));
            return [];
        }
        
        // Remove items from our current package selection when they will already be taken care of by a dependency
        HashSet<string?> foundIdentifiers = foundItems.Select(x => x.SearchedIdentifier).ToHashSet();
        // Items are kept or dropped by their own identifier against the SearchedIdentifier values
        // the search returned.
        List<SelectionHelper> remainingItems = new List<SelectionHelper>();
        
        foreach ((string itemIdentifier, SelectionHelper item) in itemsByIdentifiers)
        {
            if (foundIdentifiers.Contains(itemIdentifier))
                continue;
                
            remainingItems.Add(item);
        }
        
        return remainingItems;
    }

    /// <summary>
    /// Wraps a schema in an unchecked helper together with its distinct tags, with a single leading
    /// '#' stripped. Example: "#wpf" and "wpf" collapse to one "wpf".
    /// </summary>
    private SelectionHelper MapXaml(clsSchemaXAML schema)
    {
        IEnumerable<string> usedTags = TagFinder.FindTags(schema.bez).Select(x => x.StartsWith('#') ? x[1..] : x).Distinct();
        return new SelectionHelper(schema, false, usedTags);
    }

    /// <summary>
    /// Copies IsSelected from each old helper to the new helper with the same identifier, compared
    /// ordinally and with case. Example: if "MainView" was checked before the refresh and is still
    /// listed, its new helper is checked. Old items no longer present are skipped, so their
    /// selection is lost.
    /// </summary>
    private static void ReApplyProgress(List<SelectionHelper> previousSelectionItems,  List<SelectionHelper> currentSelectionItems)
    {
        foreach (SelectionHelper selectedItem in previousSelectionItems)
        {
            if (selectedItem.Item is not { } typedItem)
                continue;
            
            string itemIdentifier = typedItem.GetIdentifier();
            SelectionHelper? currentSelection = currentSelectionItems.FirstOrDefault(x =>
                string.Equals(x.Item.GetIdentifier(), itemIdentifier));
            
            if (currentSelection is null)
                continue;

            currentSelection.IsSelected = selectedItem.IsSelected;
        }
    }
}
