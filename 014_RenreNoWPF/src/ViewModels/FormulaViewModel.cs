/*
 * Edits the formulas held in a shared cache, keeping the code text and the description of the
 * selected formula as pending values in an unsaved-content store, keyed by item plus a key string.
 * When an item is selected, SetItemValues fills the editor from the store if a pending value
 * exists, otherwise from the item's fields. Saving copies pending values into the item's fields
 * and removes them from the store. TestFormula compiles a temporary copy of the formula, including
 * any unsaved code, on a worker thread and puts the result into the item's TempErg. Compiler
 * messages go into ErrorOutput through the UI dispatcher.
 */
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Compilation;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Business.Visual;
using RenreNo.WPF.Models;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using SiMon_Languages;
using System.Threading.Tasks;
using System;
using System.Collections.Concurrent;
using System.Collections.Immutable;
using System.Reflection;

namespace RenreNo.WPF.ViewModels;

public class FormulaViewModel : DevOpsCollectionViewModel<clsFormel>, ICanSaveCurrent, ICanSave, ICanSaveAll
{
    private IValidItemNameService _ValidItemNameService;
    private string _CurrentEditorText = "";
    private string _Description = "";
    private bool _FormulaCode_IsUnsaved;
    private bool _Description_IsUnsaved;
    private ObservableCollection<string> _ErrorOutput = new ObservableCollection<string>();

    /// <summary>
    /// Store key for the code text; the description uses nameof(Description), i.e. "Description".
    /// Store, load, save and revert must all use the same key, or pending edits are not found
    /// again.
    /// </summary>
    private const string FormulaCodeKey = "Text";

    public FormulaViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger, IValidItemNameService validItemNameService, IUnsavedContentStorage contentStorage)
        : base(cache, messageService, logger, contentStorage)
    {
        _ValidItemNameService = validItemNameService;
        TypeDescription = "formula";
        // Items are sorted by sName and filtered by a case-sensitive substring match, so a filter
        // of "Sum" matches "TotalSum" but not "totalsum".
        ItemView = CreateViewSource(GetCollection(), nameof(clsFormel.sName));
        ItemView.Filter = x => x is clsFormel y && 
            y.sName.Contains(FilterText);
    }

    protected override IEnumerable<clsFormel> GetCollection()
    {
        return _Cache.CachedFormeln;
    }

    protected override SavableContent GetContentType()
    {
        return SavableContent.Formula;
    }

    protected override bool CanChangeDescriptionExecute(clsFormel item)
    {
        return true;
    }

    protected override bool CanRevertChangesExecute(clsFormel item)
    {
        return true;
    }

    protected override bool CanSaveItemExecute(clsFormel item)
    {
        return true;
    }

    /// <summary>
    /// Each read of this property builds a new command, which runs TestFormula on the formula
    /// passed as the command parameter.
    /// </summary>
    public IAsyncRelayCommand TestFormulaCommand => new AsyncRelayCommand<clsFormel>(TestFormula, _ => true);

    public string CurrentEditorText
    {
        get { return _CurrentEditorText; }
        set
        {
            // Only a user edit is written to the store. While the base class is switching items,
            // _CurrentlyChangingItem is set, so loading a formula's text does not mark it as
            // unsaved.
            if (!_CurrentlyChangingItem && CurrentItem is not null)
            {
                _ContentStorage.StoreUnsavedContent(value, CurrentItem, FormulaCodeKey);
                FormulaCode_IsUnsaved = true;
            }
            SetProperty(ref _CurrentEditorText, value);
        }
    }
    public string Description
    {
        get { return _Description; }
        set
        {
            if (!_CurrentlyChangingItem && CurrentItem is not null)
            {
                _ContentStorage.StoreUnsavedContent(value, CurrentItem, nameof(Description));
                Description_IsUnsaved = true;
            }
            SetProperty(ref _Description, value);
        }
    }
    public bool FormulaCode_IsUnsaved
    {
        get { return _FormulaCode_IsUnsaved; }
        set { SetProperty(ref _FormulaCode_IsUnsaved, value); }
    }
    public bool Description_IsUnsaved
    {
        get { return _Description_IsUnsaved; }
        set { SetProperty(ref _Description_IsUnsaved, value); }
    }
    public ObservableCollection<string> ErrorOutput
    {
        get { return _ErrorOutput; }
        set { SetProperty(ref _ErrorOutput, value); }
    }

    protected override void ClearLoadedItem()
    {
        CurrentEditorText = "";
        Description = "";
    }

    /// <summary>
    /// Both helpers run synchronously; awaiting the completed task only satisfies the async
    /// override.
    /// </summary>
    protected override async Task SetItemValues(clsFormel item)
    {
        SetFormulaCode(item);
        SetDescription(item);

        await Task.CompletedTask;
    }

    /// <summary>
    /// A pending store entry takes priority over the saved item.formel, so switching away and back
    /// keeps edits that were not saved. This method only ever sets the unsaved flag to true and
    /// never clears it.
    /// </summary>
    private void SetFormulaCode(clsFormel item)
    {
        string _FormulaCode = item.formel;
        string unsavedContent = null;
        if (_ContentStorage.TryGetUnsavedContent<string>(item, FormulaCodeKey, out unsavedContent) && unsavedContent is not null)
        {
            _FormulaCode = unsavedContent;
            FormulaCode_IsUnsaved = true;
        }
        CurrentEditorText = _FormulaCode;
    }

    private void SetDescription(clsFormel item)
    {
        string _Description = item.bez;
        string unsavedContent = null;
        if (_ContentStorage.TryGetUnsavedContent<string>(item, nameof(Description), out unsavedContent) && unsavedContent is not null)
        {
            _Description = unsavedContent;
            Description_IsUnsaved = true;
        }
        Description = _Description;
    }

    #region interface ICanSaveCurrent, ICanSave, ICanSaveAll

    /// <summary>
    /// Looks only at the loaded item; pending edits on other formulas are not counted here.
    /// </summary>
    public bool HasUnsavedContent()
    {
        if(CurrentItem is null)
        {
            return false;
        }

        return _ContentStorage.HasUnsavedChange<clsFormel, string>(CurrentItem, nameof(Description)) ||
               _ContentStorage.HasUnsavedChange<clsFormel, string>(CurrentItem, FormulaCodeKey);
    }

    public async Task SaveCurrent()
    {
        clsFormel item = CurrentItem;
        if (item is null)
        {
            return;
        }
        await SaveItem(item);
    }

    public async Task SaveAll()
    {
        await SaveAllItems();
    }

    #endregion

    protected override async Task SaveCurrentItem(clsFormel item)
    {
        await SaveItem(item);
    }

    /// <summary>
    /// For each key, the pending value is written into the item field and then reverted in the
    /// store, so it no longer counts as unsaved. Any key without a pending value keeps its current
    /// field value.
    /// </summary>
    private async Task SaveItem(clsFormel item, bool notify = true)
    {
        if (item is null)
        {
            return;
        }

        if (_ContentStorage.HasUnsavedChange<clsFormel, string>(item, FormulaCodeKey))
        {
            item.formel = _ContentStorage.GetUnsavedContent<string>(item, FormulaCodeKey);
            _ContentStorage.RevertUnsavedContent<clsFormel, string>(item, FormulaCodeKey);
        }
        if (_ContentStorage.HasUnsavedChange<clsFormel, string>(item, nameof(Description)))
        {
            item.bez = _ContentStorage.GetUnsavedContent<string>(item, nameof(Description));
            _ContentStorage.RevertUnsavedContent<clsFormel, string>(item, nameof(Description));
        }
        item.HasUnsavedChanges = false;

        // The editor flags are cleared only if this item is the one on screen. Saving another
        // formula in the background leaves the loaded formula's indicators as they are.
        if (IsItemLoaded(item))
        {
            await ResetUnsavedFlags();
        }
        // SaveAllItems passes false so that it sends one toast for the whole batch instead of one
        // per item.
        if (notify)
        {
            await _MessageService.SendToastMessage(OutputStringHelper.SingleItemSavedMessage(TypeDescription));
            await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Formula, item, false);
        }
    }

    protected override async Task SaveAllItems()
    {
        List<clsFormel> unsavedFormulaCode = _ContentStorage.GetUnsavedItems<string, clsFormel>(FormulaCodeKey);
        List<clsFormel> unsavedDescriptions = _ContentStorage.GetUnsavedItems<string, clsFormel>(nameof(Description));
        // A formula with both pending code and a pending description appears in both lists.
        // Distinct, using clsFormel's default equality, saves it once.
        List<clsFormel> uniqueUnsavedItems = unsavedFormulaCode.Concat(unsavedDescriptions).Distinct().ToList();
        foreach (clsFormel unsavedItem in uniqueUnsavedItems)
        {
            await SaveItem(unsavedItem, false);
        }

        // These messages are sent even when both lists were empty.
        await _MessageService.SendToastMessage(OutputStringHelper.SingleItemSavedMessage(TypeDescription));
        await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Formula, null, false);
    }

    protected override async Task<clsFormel> AddNewItemToCache(string identifier)
    {
        clsFormel item = new clsFormel()
        {
            sName = identifier
        };
        bool added = await AddNewItemToCache(item);
        // A null result means the name was either a duplicate or not valid.
        return added ? item : null;
    }

    protected override async Task<bool> AddNewItemToCache(clsFormel formula)
    {
        string identifier = formula.GetIdentifier();
        // The duplicate check runs before the name-rule check, and both are asked to notify the
        // user. At most one rejection message is shown, because the method returns at the first
        // failure.
        bool contains = await CollectionContainsItemWithIdentifier(identifier, true);
        if (contains)
        {
            return false;
        }
        bool validIdentifier = await IsIdentifierValid(identifier, true);
        if(!validIdentifier)
        {
            return false;
        }
        _Cache.CachedFormeln.Add(formula);
        return true;
    }

    protected override async Task<bool> IsIdentifierValid(string identifier, bool sendMessage = false)
    {
        if(!_ValidItemNameService.IsValidFormulaName(identifier))
        {
            string ruleString = _ValidItemNameService.GetValidFormulaNameRule();
            if (sendMessage)
                await _MessageService.SendNotification("Formula name is not valid", $"\"{identifier}\" is not a valid identifier for a formula. {Environment.NewLine}Rule: {ruleString}");
            return false;
        }
        return true;
    }

    protected override bool CanPasteItemFromClipboardExecute()
    {
        return true;
    }

    protected override void ResetPastedItemValues(clsFormel item)
    {
        // A pasted copy gets ID 0 instead of keeping the source formula's ID.
        item.ID = 0;
    }

    protected override async Task SendItemsHaveBeenSavedMessage()
    {
        await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Formula, null, false);
    }

    protected override void RemoveItemFromCache(clsFormel item)
    {
        _Cache.CachedFormeln.Remove(item);
    }

    /// <summary>
    /// Only the store entries are dropped. The editor properties and the unsaved flags are not
    /// changed here.
    /// </summary>
    protected override async Task RevertItemChanges(clsFormel item)
    {
        if (item is null)
        {
            return;
        }
        _ContentStorage.RevertUnsavedContent<clsFormel, string>(item, FormulaCodeKey);
        _ContentStorage.RevertUnsavedContent<clsFormel, string>(item, nameof(Description));
        await Task.CompletedTask;
    }

    protected override async Task ResetUnsavedFlags()
    {
        FormulaCode_IsUnsaved = false;
        Description_IsUnsaved = false;
        await Task.CompletedTask;
    }

    protected override async Task ChangeDescription(clsFormel item)
    {
        if (item is null)
        {
            return;
        }

        // The dialog is seeded with the pending description if there is one, otherwise with the
        // saved bez.
        string description = item.bez;
        string content = null;
        if (_ContentStorage.TryGetUnsavedContent<string>(item, nameof(Description), out content) && content is not null)
        {
            description = content;
        }

        // For the loaded item, the value shown in the editor is compared. Returning the same text
        // leaves everything untouched and marks nothing as unsaved.
        string oldDescription = IsItemLoaded(item) ? Description : description;
        string newDescription = await AskUserForNewDescription(description);
        if (string.Equals(oldDescription, newDescription))
        {
            return;
        }

        // For the loaded item, the Description setter stores the value and raises the flag. For
        // any other item, the value goes straight into the store, since there is no editor binding
        // to update.
        if (IsItemLoaded(item))
        {
            Description = newDescription;
        }
        else
        {
            _ContentStorage.StoreUnsavedContent(newDescription, item, nameof(Description));
        }
    }

    private async Task TestFormula(clsFormel item)
    {
        try
        {
            // The busy message is sent before the null check, so the finally block clears it on
            // every path, including an early return.
            _MessageService.SendBusyMessage(true, Resources.evaluating_formula, false, _Cache.Identifier);
            if (item is null)
            {
                return;
            }
            ErrorOutput.Clear();
            item.TempErg = "";
            item.Fehler.Clear();
            // Compiling a copy lets unsaved code be tested without changing item.formel.
            clsFormel tempFormula = CreateTempFormula(item);
            List<clsFormel> formulaCollection = new List<clsFormel>
            {
                tempFormula
            };
            string codeOutput = null;
            Type compiledAssembly = null;
            object compiledClass = null;
            clsCacheBase cacheReference = _Cache;
            // Compiler callbacks run on the worker thread, but ErrorOutput is bound to the UI.
            // Each message is therefore added through Application.Current.Dispatcher.Invoke.
            Action<string> action = (message) =>
            {
                Application.Current.Dispatcher.Invoke(() => ErrorOutput.Add(message));
            };
            await Task.Run(() =>
            {
                // Generates source code from the one-formula list into codeOutput. If this fails,
                // the run stops with a message and TempErg stays empty.
                if (!modSimonCompiler.GetFormelCode(formulaCollection, ref codeOutput))
                {
                    action("Could not evaluate formula code");
                    return;
                }
                bool ignoreBc3500 = AppSettings.IgnoreBC3500CompilerError;
                clsCodeCompileError error = null;
                // The running assembly is passed as a reference for compiling the generated code.
                List<Assembly> referencedAssemblies = new List<Assembly>
                {
                    Assembly.GetExecutingAssembly()
                };
                bool codeCompiled = modSimonCompiler.CompileCode(codeOutput, item.sName, ref compiledAssembly, ref compiledClass, ref cacheReference, ref error, action, null, ignoreBc3500, referencedAssemblies, "");
                if(codeCompiled)
                {
                    // The compiled formula is looked up by sName. A null result leaves TempErg as
                    // the empty string set above.
                    object result = modSimonCompiler.InvokeFormel(item.sName, ref compiledAssembly, ref compiledClass, ref cacheReference);
                    if(result is not null)
                    {
                        item.TempErg = result.ToString();
                    }
                }
            });
        }
        finally
        {
            _MessageService.SendBusyMessage(false, "", false, "");
        }
    }

    private clsFormel CreateTempFormula(clsFormel item)
    {
        // Only sName and formel are copied. For a null item, both are empty strings; TestFormula
        // never reaches this case, because it returns earlier.
        clsFormel tempFormula = new clsFormel();

        if (item is null)
        {
            tempFormula.sName = "";
            tempFormula.formel = "";
            return tempFormula;
        }

        tempFormula.sName = item.sName;
        tempFormula.formel = item.formel;
        // Pending code from the store replaces the saved formel, so the test runs exactly what the
        // editor holds for this item.
        if (_ContentStorage.HasUnsavedChange<clsFormel, string>(item, FormulaCodeKey))
        {
            string unsavedContent = _ContentStorage.GetUnsavedContent<string>(item, FormulaCodeKey);
            tempFormula.formel = unsavedContent;
        }
        return tempFormula;
    }
}
