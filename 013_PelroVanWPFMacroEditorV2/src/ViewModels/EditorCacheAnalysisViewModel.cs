/*
 * Builds a read-only analysis of what an evaluator generates for the current editor configuration,
 * checked against the cache passed to the constructor. EvaluateResults drives the work: it may
 * first run the evaluator's analysis, then serializes the item cache to text, rebuilds three
 * backing lists (data configs, regular macros, trigger macros) and the issues summary, and finally
 * refreshes the sorted, filtered views over those lists. Changing a filter string refreshes only
 * its own view. ShowDetails toggles a details panel around a newly selected item.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using Newtonsoft.Json;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Business;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;
using System.ComponentModel;
using System.Text;
using System.Windows.Data;

namespace PelroVan.WPF.MacroEditorV2.ViewModels;

public partial class EditorCacheAnalysisViewModel : ObservableObject
{
    private readonly clsCacheBase _SimonCache;
    private readonly EditorItemCache _ItemCache;
    private readonly IEditorResultEvaluator _Evaluator;
    /// <summary>
    /// True when the caller supplied an evaluator; in that case EvaluateResults does not call
    /// AnalyseCurrentConfig on it.
    /// </summary>
    private readonly bool _HadEvaluator;

    [ObservableProperty]
    public partial int NumberOfIssues { get; set; }

    [ObservableProperty]
    public partial ICollectionView DKView { get; set; }
    [ObservableProperty]
    public partial ICollectionView MacroView { get; set; }
    [ObservableProperty]
    public partial ICollectionView TriggerMacroView { get; set; }

    /// <summary>
    /// The views wrap these exact list instances, so the lists are refilled in place with Clear and
    /// AddRange; assigning a new list would leave a view showing the old one.
    /// </summary>
    private readonly List<DatakonfigDisplayHelper> _DKs = [];
    private readonly List<MacroDisplayHelper> _Macros = [];
    private readonly List<TriggerMacroDisplayHelper> _TriggerMacros = [];

    [ObservableProperty]
    public partial EditorCacheAnalysisViews CurrentView { get; set; }

    /// <summary>
    /// One-shot flag: the first EvaluateResults switches to the Issues view and then clears it, so
    /// later evaluations keep whatever view the user chose.
    /// </summary>
    private bool _GoToIssuesOnFirstLoad = false;

    [ObservableProperty]
    public partial ItemDisplayHelper? CurrentSelectedItem { get; set; }

    [ObservableProperty]
    public partial bool AreDetailsVisible { get; set; }

    [ObservableProperty]
    public partial string DKFilterString { get; set; } = string.Empty;

    [ObservableProperty]
    public partial string MacroFilterString { get; set; } = string.Empty;

    [ObservableProperty]
    public partial string TriggerMacroFilterString { get; set; } = string.Empty;

    [ObservableProperty]
    public partial string CacheContent { get; set; } = string.Empty;
    [ObservableProperty]
    public partial string IssuesContent { get; set; } = string.Empty;


    /// <summary>
    /// When no evaluator is passed, a new EditorResultEvaluator is built from the same caches, and
    /// that is the only use of the name generator.
    /// </summary>
    public EditorCacheAnalysisViewModel(clsCacheBase simonCache, EditorItemCache itemCache, IEditorMacroSNameGenerator sNameGenerator, IEditorResultEvaluator? evaluator = null, bool goToIssues = false)
    {
        _SimonCache = simonCache;
        _ItemCache = itemCache;
        _Evaluator = evaluator ?? new EditorResultEvaluator(simonCache, itemCache, sNameGenerator);
        _HadEvaluator = evaluator != null;
        _GoToIssuesOnFirstLoad = goToIssues;

        // The views start over empty lists and get their contents only when EvaluateResults runs.
        DKView = CollectionViewSource.GetDefaultView(_DKs);
        MacroView = CollectionViewSource.GetDefaultView(_Macros);
        TriggerMacroView = CollectionViewSource.GetDefaultView(_TriggerMacros);

        DKView.SortDescriptions.Add(new SortDescription(nameof(DatakonfigDisplayHelper.SName), ListSortDirection.Ascending));
        MacroView.SortDescriptions.Add(new SortDescription(nameof(MacroDisplayHelper.SName), ListSortDirection.Ascending));
        TriggerMacroView.SortDescriptions.Add(new SortDescription(nameof(TriggerMacroDisplayHelper.SName), ListSortDirection.Ascending));

        DKView.Filter = DKFilter;
        MacroView.Filter = MacroFilter;
        TriggerMacroView.Filter = TriggerMacroFilter;
    }


    /// <summary>
    /// Refresh re-runs DKFilter over every item, so the list updates on each change to the text.
    /// </summary>
    partial void OnDKFilterStringChanged(string value)
    {
        DKView?.Refresh();
    }

    partial void OnMacroFilterStringChanged(string value)
    {
        MacroView?.Refresh();
    }

    partial void OnTriggerMacroFilterStringChanged(string value)
    {
        TriggerMacroView?.Refresh();
    }


    /// <summary>
    /// Hiding the panel, waiting 250 ms and then showing it again makes bindings see visibility go
    /// false and then true, even when switching directly from one item to another.
    /// </summary>
    [RelayCommand]
    private async Task ShowDetails(ItemDisplayHelper helper)
    {
        AreDetailsVisible = false;
        await Task.Delay(250);

        CurrentSelectedItem = helper;
        AreDetailsVisible = true;
    }

    [RelayCommand]
    private void SetView(EditorCacheAnalysisViews view)
    {
        CurrentView = view;
    }

    /// <summary>
    /// List&lt;T&gt; raises no change notifications, so after the lists are rebuilt each view must
    /// be refreshed to re-sort and re-filter the new contents.
    /// </summary>
    [RelayCommand]
    private void EvaluateResults()
    {
        var evaluator = _Evaluator;
        if (!_HadEvaluator)
        {
            evaluator.AnalyseCurrentConfig();
        }

        SetCacheContent();
        EvaluateDKs();
        EvaluateMacros();
        EvaluateTriggerMacros();
        EvaluateIssues();
        DKView?.Refresh();
        MacroView?.Refresh();
        TriggerMacroView?.Refresh();

        if (_GoToIssuesOnFirstLoad)
        {
            SetView(EditorCacheAnalysisViews.Issues);
            _GoToIssuesOnFirstLoad = false;
        }
    }


    /// <summary>
    /// Items of any other type are hidden, a blank or whitespace filter shows everything, and
    /// otherwise the name must contain the text ignoring case, so "abc" matches "XAbCy".
    /// </summary>
    private bool DKFilter(object item)
    {
        if (item is not DatakonfigDisplayHelper helper)
        {
            return false;
        }

        if (string.IsNullOrWhiteSpace(DKFilterString))
        {
            return true;
        }

        if (FilterContains(helper.SName, DKFilterString))
        {
            return true;
        }

        return false;
    }

    /// <summary>
    /// Macros also match on their template name. That name is "" when metadata parsing failed, so
    /// those macros match on their own name only.
    /// </summary>
    private bool MacroFilter(object item)
    {
        if (item is not MacroDisplayHelper helper)
        {
            return false;
        }

        if (string.IsNullOrWhiteSpace(MacroFilterString))
        {
            return true;
        }

        if (FilterContains(helper.SName, MacroFilterString))
        {
            return true;
        }

        if (FilterContains(helper.TemplateSName, MacroFilterString))
        {
            return true;
        }

        return false;
    }

    private bool TriggerMacroFilter(object item)
    {
        if (item is not TriggerMacroDisplayHelper helper)
        {
            return false;
        }

        if (string.IsNullOrWhiteSpace(TriggerMacroFilterString))
        {
            return true;
        }

        if (FilterContains(helper.SName, TriggerMacroFilterString))
        {
            return true;
        }

        return false;
    }

    /// <summary>
    /// Ordinal-style substring search using invariant-culture, case-insensitive comparison.
    /// </summary>
    private static bool FilterContains(string s1, string s2) => s1.Contains(s2, StringComparison.InvariantCultureIgnoreCase);


    /// <summary>
    /// Serialization errors are swallowed, leaving CacheContent at its previous value, which is
    /// empty before the first success.
    /// </summary>
    private void SetCacheContent()
    {
        try
        {
            CacheContent = JsonConvert.SerializeObject(_ItemCache, Formatting.Indented);
        }
        catch (Exception _)
        { }
    }

    private void EvaluateDKs()
    {
        var list = _Evaluator.CreateDataKonfigs();

        // DistinctBy keeps the first config for each sName. Given two entries named "A", one row
        // is shown with the first entry's data type. The query is lazy, so the existence lookups
        // run during AddRange, after Clear.
        IEnumerable<DatakonfigDisplayHelper> converted = list.DistinctBy(x => x.sName)
            .Select(x => new DatakonfigDisplayHelper()
            {
                SName = x.sName,
                DataType = x.valuetyp.GetEnumDescription(),
                Exists = DoesDataKonfigExist(x),
            });

        _DKs.Clear();
        _DKs.AddRange(converted);
    }

    private void EvaluateMacros()
    {
        var list = _Evaluator.CreateRegularMacroInstances();

        IEnumerable<MacroDisplayHelper> converted = list.Select(CreateMacroDisplayHelper);

        _Macros.Clear();
        _Macros.AddRange(converted);
    }

    /// <summary>
    /// A macro exists if the cache finds it by sName, and it is active only if it was found with a
    /// nonzero istAktiv. Template details are filled only when full metadata parses; otherwise the
    /// template name stays "" and Template stays null.
    /// </summary>
    private MacroDisplayHelper CreateMacroDisplayHelper(clsMacro macro)
    {
        var sName = macro.sName;
        var code = macro.MacroText;

        var findExisting = _SimonCache.FindMacro(sName);
        var exists = findExisting != null;
        var isActive = findExisting != null && findExisting.istAktiv != 0;

        var templateSName = "";
        clsMacroVorlage? existingTemplate = null;
        var templateExists = false;

        var parser = new clsMacroMetaDataParser(macro, true);
        clsMacroMetaData? metaData = null;
        // TemplateExists reflects a cache lookup by the template name read from the metadata, not
        // whether metadata was present.
        if (parser.TryGetFullMetaData(ref metaData) && metaData != null)
        {
            templateSName = metaData.MacroTemplate;
            existingTemplate = _SimonCache.FindMacroTemplate(templateSName);
            templateExists = existingTemplate != null;
        }

        return new MacroDisplayHelper()
        {
            SName = sName,
            Code = code,
            MacroExists = exists,
            Macro = macro,
            IsActive = isActive,
            MacroTemplateExists = templateExists,
            Template = existingTemplate,
            TemplateSName = templateSName
        };
    }

    private void EvaluateTriggerMacros()
    {
        var list = _Evaluator.CreateCustomTriggerMacroData();

        IEnumerable<TriggerMacroDisplayHelper> converted = list.Select(CreateTriggerMacroDisplayHelper);

        _TriggerMacros.Clear();
        _TriggerMacros.AddRange(converted);
    }

    /// <summary>
    /// Unlike regular macros, whose code is the generated text, the code shown here comes from the
    /// existing cached macro and is "" when none is found.
    /// </summary>
    private TriggerMacroDisplayHelper CreateTriggerMacroDisplayHelper(DataKonfigTriggerMacro macro)
    {
        var sName = macro.MacroName;

        var findExisting = _SimonCache.FindMacro(sName);
        var exists = findExisting != null;
        var isActive = findExisting != null && findExisting.istAktiv != 0;
        var code = findExisting?.MacroText ?? "";

        var explanation = $"Macro mapping value changes of '{macro.SourceDKName}' to '{macro.TargetDKName}'";

        return new TriggerMacroDisplayHelper()
        {
            SName = sName,
            MacroExists = exists,
            IsActive = isActive,
            Code = code,
            Explanation = explanation
        };
    }


    /// <summary>
    /// Issues are grouped by type in order of first appearance, because GroupBy keeps source order.
    /// Each group gets a heading, a bullet per description and a blank line. For issues of types X,
    /// Y, X, the output lists X with two bullets and then Y with one.
    /// </summary>
    private void EvaluateIssues()
    {
        var issues = _Evaluator.GetIssues();

        NumberOfIssues = issues.Count;

        // With zero issues a fixed message replaces the text, so the view never shows an empty
        // string after an evaluation.
        if (NumberOfIssues <= 0)
        {
            IssuesContent = "No issues";
            return;
        }


        var sb = new StringBuilder();

        var groups = issues.GroupBy(x => x.IssueType);

        foreach (var group in groups)
        {
            sb.AppendLine($"Issue type: {group.Key.GetEnumDescription()}");

            foreach (var issue in group)
            {
                sb.AppendLine($"- {issue.IssueDescription}");
            }

            sb.AppendLine();
        }

        IssuesContent = sb.ToString();
    }


    /// <summary>
    /// Existence means the config's sName is a key in the cache's data config dictionary; the value
    /// stored under it is not checked.
    /// </summary>
    private bool DoesDataKonfigExist(clsDataKonfig dk) => _SimonCache.NewDKCacheDictionary.ContainsKey(dk.sName);
}
