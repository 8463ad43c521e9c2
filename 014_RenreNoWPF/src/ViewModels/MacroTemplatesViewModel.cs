/*
 * Provides the editing screen for macro templates held in the cache's macro template list, from
 * filtering the list through editing, testing and saving. Edits are never written straight to a
 * template. Each editor setter files its text in the unsaved-content storage under a key:
 * "MacroTemplateCode" and "ParamValues" on the template, and "XAML" on the schema object that the
 * template's meta data names. A set of flags mirrors those sections for the view. SaveItem moves
 * the stored content onto the objects, and the revert and has-unsaved checks read the same keys.
 * The IO XAML editor is split into a JSON comment part and a XAML part, and a one-second
 * DispatcherTimer rebuilds its preview after typing pauses. Compile tests keep their last error
 * for each template in a dictionary that is read again whenever a template is loaded.
 */
namespace RenreNo.WPF.ViewModels
{
    using System;
    using System.CodeDom.Compiler;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Linq;
    using System.Security.Policy;
    using System.Threading.Tasks;
    using System.Windows.Controls;
    using System.Windows.Data;
    using System.Windows.Threading;
    using CommunityToolkit.Mvvm.ComponentModel;
    using CommunityToolkit.Mvvm.Input;
    using CommunityToolkit.Mvvm.Messaging;
    using Microsoft.Extensions.Configuration;
    using Newtonsoft.Json;
    using OneOf.Types;
    using Simon_MobileAppWebsocketVBHandler;
    using SiMon_Classes;
    using SiMon_Common;
    using SiMon_Common.Interfaces.Services;
    using SiMon_Common.Messages;
    using SiMon_Common.ReturnValues;
    using SiMon_Compilation;
    using PelroVan.WPF.MacroEditorV2.Models;
    using RenreNo.WPF.Business;
    using RenreNo.WPF.Business.Export;
    using RenreNo.WPF.Business.Export.Processes;
    using RenreNo.WPF.Business.Visual;
    using RenreNo.WPF.Constants;
    using RenreNo.WPF.Enums;
    using RenreNo.WPF.Examples;
    using RenreNo.WPF.Factories;
    using RenreNo.WPF.Interfaces.Services;
    using RenreNo.WPF.Messages;
    using RenreNo.WPF.Messages.Async;
    using RenreNo.WPF.Models;
    using RenreNo.WPF.Models.FileManagement;
    using RenreNo.WPF.Models.Traceable;
    using RenreNo.WPF.ReturnValues;
    using RenreNo.WPF.Tasks;
    using RenreNo.WPF.Validation;
    using SiMon_Logging;
    using SiMon_ViewerLibrary;
    using SimonVis;
    using SiMon_Languages;
    using System.ComponentModel.DataAnnotations;
    using System.Runtime.InteropServices;
    using System.Text.Json;
    using System.Text.RegularExpressions;
    using System.Web;
    using System.Windows;
    using System.Windows.Input;
    using SiMon_Compilation.ExceptionHandling;
    using CharSet = System.Runtime.InteropServices.CharSet;
    using Convert = System.Convert;
    using DataTable = System.Data.DataTable;
    using Timer = System.Timers.Timer;
    using OneOf;
    using SiMon_XAML_DLL;


    public partial class MacroTemplatesViewModel : DevOpsCollectionViewModel<clsMacroVorlage>, ICanSaveAll, ICanSaveCurrent
    {

        #region Fields

        /// <summary>
        /// Injected services are stored once in the constructor and never replaced.
        /// </summary>
        private readonly IXamlParserService _XamlParserService;
        private readonly IValidItemNameService _ValidItemNameService;
        private readonly ISimonDialogService _DialogService;
        private readonly IExecuteMacroService _ExecuteMacroService;
        private readonly IMacroTriggerParserService _MacroTriggerParserService;

        /// <summary>
        /// Messenger obtained from the dialog service. It is separate from the base messenger and
        /// carries MetaDataChangedMessage from the meta data dialog.
        /// </summary>
        private readonly IMessenger _DialogMessenger;

        // Parameters
        internal readonly Dictionary<int, SettingsMenuItem> _ParamMenuItems;
        /// <summary>
        /// Copies values between the template's stored parameters and the menu items in
        /// _ParamMenuItems, in both directions.
        /// </summary>
        internal readonly MacroParamHelper<clsMacroVorlage> _ParamHelper;
        /// <summary>
        /// Last compile error for each template object that failed its most recent test. A passing
        /// test removes the entry, and SetCompileError reads it whenever a template is loaded.
        /// </summary>
        internal readonly Dictionary<clsMacroVorlage, clsCodeCompileError> _LastCompileErrors;

        /// <summary>
        /// Guards RegisterViewModelMessageHandler and UnregisterCustomMessageHandler so the dialog
        /// handler is registered at most once and only unregistered after it was registered.
        /// </summary>
        private bool _MessengerRegistered;

        #endregion

        /// <summary>
        /// The steps rely on their order. _MacroTemplateDisplayTypes is a field initializer, so it
        /// is filled before this body runs and index 0 exists. The menu items must exist before
        /// their PropertyChanged handlers are attached and before ParamMenuItemsView is built from
        /// them.
        /// </summary>
        public MacroTemplatesViewModel(DevOpsCache cache, IMessageService messageService, IXamlParserService xamlParserService, IValidItemNameService validItemNameService,
            ISimonDialogService dialogService, ILogger logger, IExecuteMacroService executeMacroService, IMacroTriggerParserService macroTriggerParserService, IUnsavedContentStorage contentStorage) : base(cache, messageService, logger, contentStorage, true)
        {
            TypeDescription = "macro template";

            _XamlParserService = xamlParserService;
            _ValidItemNameService = validItemNameService;
            _DialogService = dialogService;
            _ExecuteMacroService = executeMacroService;
            _MacroTriggerParserService = macroTriggerParserService;

            _DialogMessenger = dialogService.GetMessenger();

            // The filter is attached right after the view is created. Every refresh then runs
            // ItemViewFilter on each template in the cache list.
            ItemView = CreateViewSource(GetCollection(), "sName");
            ItemView.Filter = ItemViewFilter;

            // Each change of CurrentMacroCodeEditorText passes through UpdateSeparateViews, which
            // refreshes the code-only and meta-only texts.
            base.PropertyChanged += UpdateSeparateViews;

            DisplayTypesView = CreateViewSource(_MacroTemplateDisplayTypes);

            // The IO type choices are every value of the IOElementType enum, offered through a
            // default collection view.
            IOTypesView = CollectionViewSource.GetDefaultView(Enum.GetValues(typeof(IOElementType)));

            // Writes the backing field directly, so the first entry, AllTemplates, is preselected
            // without raising a change notification.
            _SelectedDisplayType = _MacroTemplateDisplayTypes[0];

            // Snapshot of the names in the cache's NewDKCacheDictionary at construction time.
            // Later changes to that dictionary do not reach this list.
            AvailableTriggerParams = new List<string>(_Cache.NewDKCacheDictionary.Select(x => x.Value.sName).ToList());


            // Creates 10 parameter menu items, keyed by int as the helper produces them.
            _ParamMenuItems = MacroParamHelper<clsMacroVorlage>.CreateSettingsMenuItems(10);
            _ParamHelper = new MacroParamHelper<clsMacroVorlage>(_ParamMenuItems);
            _LastCompileErrors = new Dictionary<clsMacroVorlage, clsCodeCompileError>();

            foreach (var menuItem in _ParamMenuItems.Values)
            {
                menuItem.PropertyChanged += ParamMenuItem_PropertyChanged;
            }

            ParamMenuItemsView = CollectionViewSource.GetDefaultView(
                _ParamMenuItems.Select(x => x.Value).ToList()
            );

            RegisterViewModelMessageHandler();

            // Debounce timer for the IO XAML preview. It is started by the
            // CurrentIOsXamlEditorText setter and stopped by DispatcherTimer_Tick after it parses.
            _Timer = new DispatcherTimer();
            _Timer.Tick += DispatcherTimer_Tick;
            _Timer.Interval = new TimeSpan(0,0,1);
        }

        /// <summary>
        /// Filter used by ItemView. The display-type choice rules a template in or out first, and
        /// the name text test is applied last. When SelectedDisplayType is null or AllTemplates,
        /// neither switch case matches, so only the name text decides.
        /// </summary>
        private bool ItemViewFilter(object item)
        {
            if (item is not clsMacroVorlage template) { return false; }

            switch (SelectedDisplayType?.EnumValue)
            {
                case MacroTemplateDisplayType.TemplatesWithMeta:
                    if (!TemplateHasMetaData(template)) { return false; }
                    break;
                case MacroTemplateDisplayType.TemplatesWithoutMeta:
                    if (TemplateHasMetaData(template)) { return false; }
                    break;
            }

            return FilterTextApplies(template);
        }

        /// <summary>
        /// Builds a new meta data parser for every call. A filter refresh therefore parses each
        /// template once under the two meta data display types.
        /// </summary>
        private static bool TemplateHasMetaData(clsMacroVorlage template)
        {
            var parser = new clsMacroTemplateMetaDataParser(template, true);
            return parser.HasMetaData();
        }

        private bool FilterTextApplies(clsMacroVorlage template)
        {
            // Substring match that ignores case. With FilterText "Pump", a template named
            // "MainPUMP_1" passes and "Valve" does not.
            return template.sName.Contains(FilterText, StringComparison.OrdinalIgnoreCase);
        }

        [ObservableProperty]
        private RenreNo.WPF.Models.EnumCollectionHelper<RenreNo.WPF.Enums.MacroTemplateDisplayType> ?_SelectedDisplayType;
        /// <summary>
        /// The three display choices, in this order: all, with meta data, without meta data. The
        /// constructor selects the first one.
        /// </summary>
        private readonly List<RenreNo.WPF.Models.EnumCollectionHelper<RenreNo.WPF.Enums.MacroTemplateDisplayType>> _MacroTemplateDisplayTypes = GetDisplayTypes();
        [ObservableProperty]
        private System.ComponentModel.ICollectionView _DisplayTypesView;

        private static List<EnumCollectionHelper<MacroTemplateDisplayType>> GetDisplayTypes()
        {
            List<EnumCollectionHelper<MacroTemplateDisplayType>> temp = new List<EnumCollectionHelper<MacroTemplateDisplayType>>()
            {
                new(MacroTemplateDisplayType.AllTemplates, "Display all macro templates"),
                new(MacroTemplateDisplayType.TemplatesWithMeta, "Display templates with meta data"),
                new(MacroTemplateDisplayType.TemplatesWithoutMeta, "Display templates without meta data"),
            };
            return temp;
        }

        protected override IEnumerable<clsMacroVorlage> GetCollection()
        {
            return _Cache.CachedMacroVorlagen;
        }

        protected override SavableContent GetContentType()
        {
            return SavableContent.MacroTemplate;
        }

        #region Commands

        /// <summary>
        /// Each command property builds a new command object every time it is read. Its CanExecute
        /// always returns true.
        /// </summary>
        public IAsyncRelayCommand ResetParameterValueCommand => new AsyncRelayCommand<SettingsMenuItem>(ResetParameterValue, _ => true);
        public IAsyncRelayCommand TestCurrentMacroCodeCommand => new AsyncRelayCommand(TestCurrentMacroCode, () => true);
        public IAsyncRelayCommand TestEveryMacroCodeCommand => new AsyncRelayCommand(TestEveryMacroCode, () => true);
        public IAsyncRelayCommand ToggleSaveSubMenuCommand => new AsyncRelayCommand(ToggleSaveSubMenu, () => true);
        public IAsyncRelayCommand ToggleTestSubMenuCommand => new AsyncRelayCommand(ToggleTestSubMenu, () => true);
        public IAsyncRelayCommand PreviewIOsXamlCommand => new AsyncRelayCommand(PreviewIOsXaml, () => true);
        public IAsyncRelayCommand OpenJsonEditPopoutCommand => new AsyncRelayCommand(OpenJsonEditPopout, () => true);
        public IAsyncRelayCommand AddAllJsonItemsCommand => new AsyncRelayCommand(AddAllJsonItems, () => true);
        public IAsyncRelayCommand AddJsonItemCommand => new AsyncRelayCommand(AddJsonItem, () => true);
        public IAsyncRelayCommand CreateMultipleMacroInstancesCommand => new AsyncRelayCommand<clsMacroVorlage>(CreateMultipleMacroInstances, _ => true);
        public IAsyncRelayCommand ExecuteAllMacrosCommand => new AsyncRelayCommand<clsMacroVorlage>(ExecuteAllMacros, _ => true);

        #endregion

        #region Properties


        public ISimonDialogService DialogService => _DialogService;

        [ObservableProperty]
        private ICollectionView _ParamMenuItemsView;

        [ObservableProperty]
        private string _CurrentMacroEditorOnlyCodeText = "";
        [ObservableProperty]
        private string _CurrentMacroEditorOnlyMetaDataText = "";

        [ObservableProperty]
        private object _IOPreview;

        private string _CurrentMacroCodeEditorText = "";
        /// <summary>
        /// Text of the full macro code editor. A user edit is trimmed of a starting comment first,
        /// then stored as unsaved "MacroTemplateCode" for the current item, and MacroCodeIsUnsaved
        /// is raised. While an item is being loaded (_CurrentlyChangingItem), or when no item is
        /// selected, the value is only displayed and is not stored.
        /// </summary>
        public string CurrentMacroCodeEditorText
        {
            get => _CurrentMacroCodeEditorText;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null)
                {
                    MacroToolboxHelperItem.CheckForStartingCommentAndTrim(ref value);
                    _ContentStorage.StoreUnsavedContent(value, CurrentItem, "MacroTemplateCode");
                    MacroCodeIsUnsaved = true;
                }

                // SetProperty raises PropertyChanged whenever the value changes, even during
                // loading, so UpdateSeparateViews also refreshes the split views when an item is
                // loaded.
                SetProperty(ref _CurrentMacroCodeEditorText, value);
            }
        }


        private string _CurrentDescriptionXamlEditorText = "";
        /// <summary>
        /// The description XAML is stored under the schema object named by
        /// CurrentItem.MetaData.DescriptionSchema, not under the template. If no cached schema has
        /// that name, the edit is shown in the editor but not recorded anywhere.
        /// </summary>
        public string CurrentDescriptionXamlEditorText
        {
            get => _CurrentDescriptionXamlEditorText;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null)
                {
                    var schemaXaml = Cache.CachedSchemaXAML.Where(x => x.sName == CurrentItem.MetaData.DescriptionSchema).FirstOrDefault();
                    if (schemaXaml != null)
                    {
                        _ContentStorage.StoreUnsavedContent(value, schemaXaml, "XAML");
                        DescriptionXAMLIsUnsaved = true;
                        // Marks the template itself as changed, because the schema key alone would
                        // not flag it in the item list.
                        CurrentItem.HasUnsavedChanges = true;
                        CheckForVisuUnsaved();
                    }
                }
                SetProperty(ref _CurrentDescriptionXamlEditorText, value);
            }

        }

        private string _CurrentTooltipXamlEditorText = "";
        /// <summary>
        /// Works like the description editor, but for the schema named by ToolTipSchema, and raises
        /// TooltipXAMLIsUnsaved.
        /// </summary>
        public string CurrentTooltipXamlEditorText
        {
            get => _CurrentTooltipXamlEditorText;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null)
                {
                    var schemaXaml = Cache.CachedSchemaXAML.Where(x => x.sName == CurrentItem.MetaData.ToolTipSchema).FirstOrDefault();
                    if (schemaXaml != null)
                    {
                        _ContentStorage.StoreUnsavedContent(value, schemaXaml, "XAML");
                        TooltipXAMLIsUnsaved = true;
                        CurrentItem.HasUnsavedChanges = true;
                        CheckForVisuUnsaved();
                    }
                }
                SetProperty(ref _CurrentTooltipXamlEditorText, value);
            }

        }

        private string _CurrentIOsXamlEditorText = "";
        /// <summary>
        /// Works like the other XAML editors for the schema named by IOSchema. It also splits the
        /// text into the XAML-only and JSON-only fields and schedules a preview rebuild.
        /// </summary>
        public string CurrentIOsXamlEditorText
        {
            get => _CurrentIOsXamlEditorText;
            set
            {
                if (!_CurrentlyChangingItem && CurrentItem != null)
                {
                    var schemaXaml = Cache.CachedSchemaXAML.Where(x => x.sName == CurrentItem.MetaData.IOSchema).FirstOrDefault();
                    if (schemaXaml != null)
                    {
                        _ContentStorage.StoreUnsavedContent(value, schemaXaml, "XAML");
                        IOsXAMLIsUnsaved = true;
                        CurrentItem.HasUnsavedChanges = true;
                        CheckForVisuUnsaved();
                    }
                }

                SetProperty(ref _CurrentIOsXamlEditorText, value);

                // SetXAML writes the two split fields. Their change hooks call UpdateXamlText,
                // which writes this property again. The CommunityToolkit-generated setters raise
                // those hooks only when the value actually differs.
                SetXAML(value);

                // Debounce timing, traced. When the timer is idle, it starts with
                // _CountdownTillParse at 0, so the preview is rebuilt at the first tick, after 1
                // second. Each further edit while it runs sets the countdown to 2, and the ticks
                // count 2, 1, 0 before parsing, so the rebuild comes about 3 seconds after the
                // last edit.
                if (!_Timer.IsEnabled) { _Timer.Start(); }
                else
                {
                    _CountdownTillParse = 2;
                }
            }
        }

        [ObservableProperty]
        private bool _ShowIOsXamlInSplitView = true;
        [ObservableProperty]
        private string _CurrentIOsXamlXamlOnly = "";
        [ObservableProperty]
        private string _CurrentIOsXamlJsonOnly = "";

        partial void OnCurrentIOsXamlXamlOnlyChanged(string oldValue, string newValue)
        {
            UpdateXamlText();
        }

        partial void OnCurrentIOsXamlJsonOnlyChanged(string oldValue, string newValue)
        {
            UpdateXamlText();
        }

        /// <summary>
        /// Rebuilds the combined IO editor text from its two parts. Empty or whitespace JSON gives
        /// the XAML alone. JSON that already begins with "&lt;!--" is prefixed as is. Any other
        /// JSON is wrapped, so "[{...}]" with XAML "&lt;Grid/&gt;" becomes
        /// "&lt;!--[{...}]--&gt;&lt;Grid/&gt;".
        /// </summary>
        private void UpdateXamlText()
        {
            if (CurrentIOsXamlJsonOnly.IsNullOrWhiteSpace())
            {
                CurrentIOsXamlEditorText = CurrentIOsXamlXamlOnly;
            }
            else if (CurrentIOsXamlJsonOnly.StartsWith("<!--"))
            {
                CurrentIOsXamlEditorText = CurrentIOsXamlJsonOnly + CurrentIOsXamlXamlOnly;
            }
            else
            {
                CurrentIOsXamlEditorText = "<!--" + CurrentIOsXamlJsonOnly + "-->" + CurrentIOsXamlXamlOnly;
            }
        }

        [ObservableProperty]
        private CustomIOMetaData _JsonObject = new();

        [ObservableProperty]
        private ICollectionView _IOTypesView;

        [ObservableProperty]
        private IOElementType _SelectedIOType = IOElementType.Undefined;

        [ObservableProperty]
        private List<string> _AvailableTriggerParams;

        [ObservableProperty]
        private bool _IsToolboxVisible;

        /// <summary>
        /// Enables the XAML tabs. SetXAMLs sets it to true only when the meta data names at least
        /// one schema.
        /// </summary>
        [ObservableProperty]
        private bool _MetaDataSchemasSet = false;

        // Flags to check for all sections that have unsaved changes
        [ObservableProperty]
        private bool _MacroCodeIsUnsaved;
        [ObservableProperty]
        private bool _MacroCodeOnlyIsUnsaved;
        [ObservableProperty]
        private bool _MetaDataIsUnsaved;
        [ObservableProperty]
        private bool _TriggerParamsAreUnsaved;
        [ObservableProperty]
        private bool _TooltipXAMLIsUnsaved;
        [ObservableProperty]
        private bool _DescriptionXAMLIsUnsaved;
        [ObservableProperty]
        private bool _IOsXAMLIsUnsaved;
        [ObservableProperty]
        private bool _VisuIsUnsaved;
        [ObservableProperty]
        private bool _HasCompileErrors;
        [ObservableProperty]
        private clsCodeCompileError _CurrentCompileErrors;

        #endregion

        #region overrides
        /// <summary>
        /// Reverting, saving and pasting are always allowed for macro templates, and local changes
        /// are reverted when a package is installed.
        /// </summary>
        protected override bool CanRevertChangesExecute(clsMacroVorlage item) => true;

        protected override bool CanSaveItemExecute(clsMacroVorlage item) => true;

        protected override bool RevertLocalChangesOnPackageInstall() => true;

        protected override bool CanPasteItemFromClipboardExecute() => true;

        /// <summary>
        /// A pasted copy gets ID 0, so it does not keep the ID of the template it was copied from.
        /// </summary>
        protected override void ResetPastedItemValues(clsMacroVorlage item)
        {
            item.ID = 0;
        }

        protected override async Task SendItemsHaveBeenSavedMessage()
        {
            await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.MacroTemplate);
        }
        protected override void RemoveItemFromCache(clsMacroVorlage item)
        {
            _Cache.CachedMacroVorlagen.Remove(item);
        }
        /// <summary>
        /// Always drops the template's unsaved code and parameter values. Schema XAML is dropped
        /// too, but only when meta data exists and all three named schemas are found in the cache.
        /// If any one is missing, none of the three schemas is reverted.
        /// </summary>
        protected override async Task RevertItemChanges(clsMacroVorlage item)
        {
            if (item == null) { return; }
            var metaData = item.MetaData;
            if (metaData == null)
            {
                _ContentStorage.RevertUnsavedContent<clsMacroVorlage, String>(item, "MacroTemplateCode");
                _ContentStorage.RevertUnsavedContent<clsMacroVorlage, Dictionary<int, string>>(item, "ParamValues");
                return;
            }

            var iosSchemaXaml = _Cache.CachedSchemaXAML.Where(x => x.sName == metaData.IOSchema).FirstOrDefault();
            var descriptionSchemaXaml = _Cache.CachedSchemaXAML.Where(x => x.sName == metaData.DescriptionSchema).FirstOrDefault();
            var tooltipSchemaXaml = _Cache.CachedSchemaXAML.Where(x => x.sName == metaData.ToolTipSchema).FirstOrDefault();
            if (iosSchemaXaml == null || descriptionSchemaXaml == null || tooltipSchemaXaml == null)
            {
                _ContentStorage.RevertUnsavedContent<clsMacroVorlage, String>(item, "MacroTemplateCode");
                _ContentStorage.RevertUnsavedContent<clsMacroVorlage, Dictionary<int, string>>(item, "ParamValues");
                return;
            }
            _ContentStorage.RevertUnsavedContent<clsMacroVorlage, String>(item, "MacroTemplateCode");
            _ContentStorage.RevertUnsavedContent<clsMacroVorlage, Dictionary<int, string>>(item, "ParamValues");
            _ContentStorage.RevertUnsavedContent<clsSchemaXAML, String>(iosSchemaXaml, "XAML");
            _ContentStorage.RevertUnsavedContent<clsSchemaXAML, String>(descriptionSchemaXaml, "XAML");
            _ContentStorage.RevertUnsavedContent<clsSchemaXAML, String>(tooltipSchemaXaml, "XAML");


            await Task.CompletedTask;
        }
        /// <summary>
        /// Clears the flags of the sections that SaveItem writes back. VisuIsUnsaved is then
        /// recomputed from the three XAML flags, which leaves it false.
        /// </summary>
        protected override async Task ResetUnsavedFlags()
        {
            MacroCodeIsUnsaved = false;
            TriggerParamsAreUnsaved = false;
            IOsXAMLIsUnsaved = false;
            DescriptionXAMLIsUnsaved = false;
            TooltipXAMLIsUnsaved = false;
            CheckForVisuUnsaved();

            await Task.CompletedTask;
        }

        #endregion

        #region Commands
        /// <summary>
        /// Clears the chosen value of one parameter menu item. Its PropertyChanged then stores the
        /// new parameter set as unsaved through ParamMenuItem_PropertyChanged.
        /// </summary>
        private async Task ResetParameterValue(SettingsMenuItem? item)
        {
            if (CurrentItem == null) { return; }
            if (item == null) { return; }
            item.SelectedChoice = "";
            await Task.CompletedTask;
        }

        /// <summary>
        /// Compiles only the selected template. The result has three outcomes: success, a compile
        /// error that is kept and shown in the error tab, or a configuration issue that is only
        /// toasted. The busy message is always switched off in finally, also after an exception.
        /// </summary>
        private async Task TestCurrentMacroCode()
        {
            var item = CurrentItem;
            if (item == null) { return; }
            try
            {
                _MessageService.SendBusyMessage(true, Resources.testing_macro_code, false, _Cache.Identifier);

                var compiler = new MacroCodeCompileHelper(_Cache);

                var testResult = await compiler.TestMacroTemplateCode(item);
                await testResult.Match(
                    async _ => await HandleSuccessfulMacroCodeCompilation(item, true),
                    async error => await HandleUnsuccessfulMacroCodeCompilation(item, error, true),
                    async configIssue => await _MessageService.SendToastMessage(configIssue.Message)
                );
            }
            catch (Exception ex)
            {
                await _MessageService.SendToastMessage(Resources.exception_during_code_compilation);
                _Logger.LogError(ex);
            }
            finally
            {
                _MessageService.SendBusyMessage(false);
            }
        }

        private async Task TestEveryMacroCode()
        {
            var item = CurrentItem;
            if (item == null) { return; }

            try
            {
                _MessageService.SendBusyMessage(true, Resources.testing_macro_code, false, _Cache.Identifier);

                var compiler = new MacroCodeCompileHelper(_Cache);

                var testResult = await compiler.TestAllMacroTemplatesCode();
                await testResult.Match(
                    async _ => await HandleSuccessfulMacroCodeCompilation(),
                    async error => await HandleUnsuccessfulMacroCodeCompilation(),
                    async configIssue => await _MessageService.SendToastMessage(configIssue.Message)
                );
            }
            catch (Exception ex)
            {
                await _MessageService.SendToastMessage(Resources.exception_during_code_compilation);
                _Logger.LogError(ex);
            }
            finally
            {
                _MessageService.SendBusyMessage(false);
            }
        }

        /// <summary>
        /// Handles an all-templates pass. It sets FehlerFarbe to "0" on every template, clears the
        /// error tab and empties the stored errors, so no template keeps an old error.
        /// </summary>
        private async Task HandleSuccessfulMacroCodeCompilation()
        {
            foreach (var macro in GetCollection())
            {
                macro.FehlerFarbe = "0";
            }

            HasCompileErrors = false;
            CurrentCompileErrors = null;

            _LastCompileErrors.Clear();

            await _MessageService.SendToastMessage(Resources.successfully_compiled_macro_code);
        }
        /// <summary>
        /// Handles one passing template. Its stored error is removed. The error tab and the toast
        /// are only touched when isCurrentItem is true, so batch calls change neither.
        /// </summary>
        private async Task HandleSuccessfulMacroCodeCompilation(clsMacroVorlage macro, bool isCurrentItem)
        {
            if (macro == null) { return; }
            macro.FehlerFarbe = "0";


            if(_LastCompileErrors.ContainsKey(macro))
            {
                _LastCompileErrors.Remove(macro);
            }

            if(isCurrentItem)
            {
                SetCompileErrorsForCurrentItem(null);
                await _MessageService.SendToastMessage(Resources.successfully_compiled_macro_code);
            }
        }
        /// <summary>
        /// Handles one failing template. It sets FehlerFarbe to "1" and adds the error to
        /// _LastCompileErrors or replaces the earlier entry. A null template or null error does
        /// nothing.
        /// </summary>
        private async Task HandleUnsuccessfulMacroCodeCompilation(clsMacroVorlage macro, clsCodeCompileError errorItem, bool isCurrentItem)
        {
            if (macro == null || errorItem ==null) { return; }
            macro.FehlerFarbe = "1";

            if(_LastCompileErrors.ContainsKey(macro))
            {
                _LastCompileErrors[macro] = errorItem;
            }
            else
            {
                _LastCompileErrors.Add(macro, errorItem);
            }

            if(isCurrentItem)
            {
                SetCompileErrorsForCurrentItem(errorItem);
                await _MessageService.SendToastMessage(Resources.could_not_compile_macro_code_see_error_tab);
            }
        }

        /// <summary>
        /// HasCompileErrors is derived from the error object, so passing null both hides the error
        /// tab state and clears the shown error.
        /// </summary>
        private void SetCompileErrorsForCurrentItem(clsCodeCompileError ?errorItem)
        {
            HasCompileErrors = errorItem != null;
            CurrentCompileErrors = errorItem;
        }


        /// <summary>
        /// Tests each template separately, using a list copy of the collection, and records a pass
        /// or a failure for each. Configuration issues are ignored for single templates. The loaded
        /// item's error tab is not refreshed here; it picks up its stored error the next time the
        /// item is loaded.
        /// </summary>
        private async Task HandleUnsuccessfulMacroCodeCompilation()
        {
            var items = GetCollection().ToList();
            var compiler = new MacroCodeCompileHelper(_Cache);
            foreach (var item in items)
            {
                var testResult = await compiler.TestMacroTemplateCode(item);
                await testResult.Match(
                    async _ => await HandleSuccessfulMacroCodeCompilation(item, false),
                    async error => await HandleUnsuccessfulMacroCodeCompilation(item, error, false),
                    async _ => await Task.CompletedTask
                );
            }
            await _MessageService.SendToastMessage(Resources.macros_with_compile_errors);
        }


        /// <summary>
        /// VisuIsUnsaved is true when any of the three XAML sections is unsaved.
        /// </summary>
        private void CheckForVisuUnsaved()
        {
            if (IOsXAMLIsUnsaved || DescriptionXAMLIsUnsaved || TooltipXAMLIsUnsaved)
            {
                VisuIsUnsaved = true;
            }
            else
            {
                VisuIsUnsaved = false;
            }
        }



        [ObservableProperty]
        private bool _IsTestingSubMenuVisible;

        [ObservableProperty]
        private bool _IsSavingSubMenuVisible;

        [ObservableProperty]
        private bool _IsAdvancedFilterVisible;

        [ObservableProperty]
        private bool _IsJsonAddPopoutVisible;

        /// <summary>
        /// Acts as a "show" rather than a toggle. When the save submenu is already open nothing
        /// happens; otherwise both submenus are closed and the save one opens, so at most one is
        /// visible.
        /// </summary>
        private async Task ToggleSaveSubMenu()
        {
            if (IsSavingSubMenuVisible)
            {
                return;
            }

            ResetAllSubMenus();
            IsSavingSubMenuVisible = true;

            await Task.CompletedTask;
        }

        private async Task ToggleTestSubMenu()
        {
            if (IsTestingSubMenuVisible)
            {
                return;
            }

            ResetAllSubMenus();
            IsTestingSubMenuVisible = true;

            await Task.CompletedTask;
        }

        /// <summary>
        /// Builds the IO preview. The parsed schema XAML sits in a border, and a grid on top of it
        /// holds one connector element per JSON entry whose name matches a meta data DK. Empty XAML
        /// or any exception gives an empty Grid. When parsing fails, the method returns before
        /// IOPreview is assigned.
        /// </summary>
        private Task PreviewIOsXaml()
        {
            try
            {
                Grid grid = new Grid()
                {
                    VerticalAlignment = VerticalAlignment.Top,
                    HorizontalAlignment = HorizontalAlignment.Left
                };

                var previewBorder = new Border()
                {
                    VerticalAlignment = VerticalAlignment.Top,
                    HorizontalAlignment = HorizontalAlignment.Left
                };

                // Created here but never used later in this method. The actual parse goes through
                // _XamlParserService in TryParseXaml.
                SiMon_XAML_DLL.DefaultXamlParserService parserService = new SiMon_XAML_DLL.DefaultXamlParserService(Messenger, _Logger);
                SimonVis.XamlDisplay? parsedXaml = null;

                if (string.IsNullOrWhiteSpace(CurrentIOsXamlXamlOnly))
                {
                    IOPreview = new Grid();
                    return Task.CompletedTask;
                }

                if (TryParseXaml(out parsedXaml))
                {
                    previewBorder.Child = parsedXaml;
                }
                else
                {
                    if (parsedXaml != null)
                    {
                        parsedXaml.Width = 500;
                        parsedXaml.Height = 500;
                        previewBorder.Child = parsedXaml;
                    }
                    Trace.TraceInformation("Could not parse custom Macro-content because there was a XAML error");
                    return Task.CompletedTask;
                }

                var previewBorderWrapper = new Grid();
                previewBorderWrapper.Children.Add(previewBorder);

                // The JSON list is read from the comment inside the combined editor text, not from
                // the JSON-only field.
                string jsonContent = RegExHelper.ExtractCommentContent(CurrentIOsXamlEditorText);
                var val = JsonConvert.DeserializeObject<List<CustomIOMetaData>>(jsonContent);

                if (val == null)
                {
                    IOPreview = previewBorderWrapper;
                    return Task.CompletedTask;
                }

                // Without a loaded template there are no DKs to match, so only the parsed XAML is
                // shown.
                if (CurrentItem == null)
                {
                    IOPreview = previewBorderWrapper;
                    return Task.CompletedTask;
                }

                foreach (var item in val)
                {
                    if (item.IOType == IOElementType.Input)
                    {
                        // Inputs match on PName and outputs match on SName. Every matching DK adds
                        // its own element, so two DKs with the same name produce two stacked
                        // elements.
                        foreach (var dk in CurrentItem.MetaData.InputDKs)
                        {
                            if (dk.PName == item.Name)
                            {
                                // The margin moves the element by 19 from the JSON coordinates. An
                                // entry at X 200, Y 20 gets the left and top margin 181 and 1.
                                PelroVan.WPF.MacroEditorV2.Controls.IO.CustomInputElement custElement = new PelroVan.WPF.MacroEditorV2.Controls.IO.CustomInputElement(false)
                                {
                                    Degree = item.Angle,
                                    HorizontalAlignment = HorizontalAlignment.Left,
                                    VerticalAlignment = VerticalAlignment.Top,
                                    Margin = new Thickness(item.X - 19, item.Y - 19, 0, 0),
                                    IsConnectorLineVisible = item.ShowLine,
                                    LengthMultiplier = item.LengthMultiplier,
                                };
                                grid.Children.Add(custElement);
                            }
                        }
                    }
                    else if (item.IOType == IOElementType.Output)
                    {
                        foreach (var dk in CurrentItem.MetaData.OutputDKs)
                        {
                            if (dk.SName == item.Name)
                            {
                                PelroVan.WPF.MacroEditorV2.Controls.IO.CustomOutputElement custElement = new PelroVan.WPF.MacroEditorV2.Controls.IO.CustomOutputElement(false)
                                {
                                    Degree = item.Angle,
                                    HorizontalAlignment = HorizontalAlignment.Left,
                                    VerticalAlignment = VerticalAlignment.Top,
                                    Margin = new Thickness(item.X - 19, item.Y - 19, 0, 0),
                                    IsConnectorLineVisible = item.ShowLine,
                                    LengthMultiplier = item.LengthMultiplier,
                                };
                                grid.Children.Add(custElement);
                            }
                        }
                    }
                }
                previewBorderWrapper.Children.Add(grid);
                IOPreview = previewBorderWrapper;

            }
            catch
            {
                IOPreview = new Grid();
                return Task.CompletedTask;
            }

            return Task.CompletedTask;
        }

        /// <summary>
        /// Returns true only when the service gives back a XamlDisplay with no
        /// XamlExceptionContent. A display that carries an exception is still handed out through
        /// parsedXaml, together with false.
        /// </summary>
        private bool TryParseXaml(out SimonVis.XamlDisplay? parsedXaml)
        {
            parsedXaml = null;
            try
            {
                string cleanedXAML = CurrentIOsXamlXamlOnly.ToString();

                // "$name$" is replaced without regard to case, so "$NAME$" is also substituted
                // with "Preview_Instance".
                cleanedXAML = cleanedXAML.Replace("$name$", "Preview_Instance", StringComparison.InvariantCultureIgnoreCase);
                if (string.IsNullOrWhiteSpace(cleanedXAML))
                {
                    return false;
                }

                var result = _XamlParserService.ParseXamlSchemaLazy(_Cache, cleanedXAML, _Logger, true, true, null);

                var xamlDisplay = result as SimonVis.XamlDisplay;
                if (xamlDisplay != null)
                {
                    parsedXaml = xamlDisplay;
                    if (!string.IsNullOrWhiteSpace(xamlDisplay.XamlExceptionContent))
                    {
                        return false;
                    }
                }
                return parsedXaml != null;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        /// <summary>
        /// Opening the JSON popout always closes the advanced filter, so the two are never open
        /// together.
        /// </summary>
        private Task OpenJsonEditPopout()
        {
            IsAdvancedFilterVisible = false;
            IsJsonAddPopoutVisible = true;
            return Task.CompletedTask;
        }

        /// <summary>
        /// Appends JsonObject to the JSON array. An empty JSON part starts a new array. Otherwise
        /// the text is cut at its first ']' and the new item is added, so "[{a}]" plus {b} gives
        /// "[{a},{b}]". Any exception is swallowed.
        /// </summary>
        private Task AddJsonItem()
        {
            try
            {
                if (JsonObject == null) return Task.CompletedTask;

                string jsonString = JsonConvert.SerializeObject(JsonObject, Formatting.Indented);

                if (string.IsNullOrEmpty(CurrentIOsXamlJsonOnly))
                {
                    CurrentIOsXamlJsonOnly = "[" + jsonString + "]";
                }
                else
                {
                    CurrentIOsXamlJsonOnly = CurrentIOsXamlJsonOnly.Split(']').First() + "," + jsonString + "]";
                }
            }
            catch { return Task.CompletedTask; }
            return Task.CompletedTask;
        }

        /// <summary>
        /// Replaces the whole JSON part with one entry per visible input DK and per output DK.
        /// Hidden inputs and null DKs are skipped.
        /// </summary>
        private Task AddAllJsonItems()
        {
            try
            {
                if (CurrentItem == null) { return Task.CompletedTask; }
                var comparedMetaData = CurrentItem.MetaData;
                if (comparedMetaData == null) { return Task.CompletedTask; }

                List<CustomIOMetaData> jsonList = new List<CustomIOMetaData>();
                foreach (var dk in comparedMetaData.InputDKs)
                {
                    if (dk == null) { continue; }
                    if (dk.IsHidden) { continue; }

                    CustomIOMetaData temp = new CustomIOMetaData();
                    temp.IOType = dk.IOElementType;
                    temp.Name = dk.PName;
                    // Stacks the entries 20 apart by the number of entries of the same IO type
                    // already added. Two inputs and one output get Y values 0, 20 and 0, and the
                    // output also gets X 200.
                    temp.Y = 20 * (jsonList.Where(x => x.IOType == IOElementType.Input).Count());
                    jsonList.Add(temp);
                }
                foreach (var dk in comparedMetaData.OutputDKs)
                {
                    if (dk == null) { continue; }

                    CustomIOMetaData temp = new CustomIOMetaData();
                    temp.IOType = dk.IOElementType;
                    temp.Name = dk.SName;
                    temp.Y = 20 * (jsonList.Where(x => x.IOType == IOElementType.Output).Count());
                    temp.X = 200;
                    jsonList.Add(temp);
                }

                string temp2 = JsonConvert.SerializeObject(jsonList, Formatting.Indented);
                CurrentIOsXamlJsonOnly = temp2;
            }
            catch { return Task.CompletedTask; }
            return Task.CompletedTask;
        }

        private void ResetAllSubMenus()
        {
            IsSavingSubMenuVisible = false;
            IsTestingSubMenuVisible = false;
        }

        /// <summary>
        /// Asks a dialog, through the message service, for the instances to create. The result has
        /// three outcomes: created instances, cancel, or invalid parameters, each handled
        /// separately.
        /// </summary>
        private async Task CreateMultipleMacroInstances(clsMacroVorlage? item)
        {
            if (item is null) { return; }

            var result = await _MessageService.SendCreateMultipleMacroInstancesMessage(_Cache, item);

            await result.Match(
                    async m => await CreateMultipleMacroInstances(m),
                    async _ => await _MessageService.SendToastMessage("Cancelled"),
                    async _ => await _MessageService.SendToastMessage("Invalid parameter")
                );
        }

        /// <summary>
        /// Adds every returned macro instance to the cache's macro list, then announces that macros
        /// were saved. A null result or a null instance list does nothing.
        /// </summary>
        private async Task CreateMultipleMacroInstances(CreateMultipleMacroInstancesMessageResult result)
        {
            if (result == null || result.MacroInstances == null) { return; }

            foreach (clsMacro macroInstance in result.MacroInstances)
            {
                _Cache.CachedMacros.Add(macroInstance);
            }
            await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.Macro);
        }

        /// <summary>
        /// Lets the user pick one of the template's triggers and runs all macros of the template
        /// with it. A null choice counts as cancel and only shows a toast.
        /// </summary>
        private async Task ExecuteAllMacros(clsMacroVorlage? item)
        {
            if (item is null) { return; }

            var availableTriggers = GetTriggersOf(item);
            string? trigger = await _MessageService.SendTriggerSelectionRequest(availableTriggers);

            if (trigger == null)
            {
                await ShowToast("Cancelled");
                return;
            }

            await _ExecuteMacroService.ExecuteAllMacros(item, trigger);
        }
        /// <summary>
        /// Trigger parsing errors are only written to debug output and give an empty list.
        /// </summary>
        private List<string> GetTriggersOf(clsMacroVorlage? item)
        {
            if (item == null)
            {
                return new List<string>();
            }

            try
            {
                var triggers = _MacroTriggerParserService.GetTriggers(item);
                // A null from the parser service also ends in the empty list below.
                if (triggers != null)
                {
                    return triggers;
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex);
            }
            return new List<string>();
        }
        #endregion

        #region Registration for Dialog-messaging
        protected override void RegisterCustomMessageHandler()
        {
            // Not used
        }

        /// <summary>
        /// Registration runs once, from the constructor. The flag blocks a second registration for
        /// the same recipient.
        /// </summary>
        private void RegisterViewModelMessageHandler()
        {
            if (!_MessengerRegistered)
            {
                _DialogMessenger?.Register<MetaDataChangedMessage>(this, HandleMetaDataChangedMessage);
                _MessengerRegistered = true;
            }
        }

        /// <summary>
        /// Removes the dialog handler only when it was registered, and clears the flag so that
        /// registering again is possible.
        /// </summary>
        protected override void UnregisterCustomMessageHandler()
        {
            if (_MessengerRegistered)
            {
                _DialogMessenger.Unregister<MetaDataChangedMessage>(this);
                _MessengerRegistered = false;
            }
        }
        #endregion

        // MessageHandler for Meta-Data-changed message from dialog
        private async void HandleMetaDataChangedMessage(object sender, MetaDataChangedMessage m)
        {
            // Runs only for messages whose Item is a macro template and whose MetaData is set.
            // Anything else is ignored.
            if(m is not {Item: clsMacroVorlage template} || m.MetaData == null) { return; }

            var metaData = m.MetaData;
            string sname = template.sName;
            string macrocode = template.MacroText;
            string? content = null;
            // Starts from the pending unsaved code if there is any, so regenerating does not throw
            // away edits that were not yet saved.
            if (_ContentStorage.TryGetUnsavedContent(template, "MacroTemplateCode", out content) && content != null)
            {
                macrocode = content;
            }

            if (CurrentItem != null)
            {
                CurrentItem.MetaData = metaData;
            }

            var parser = new clsMacroTemplateMetaDataParser(sname, macrocode, true);
            var generator = new clsMacroMetaDataGenerator(parser, metaData);

            string generatedMacroCode = "";
            // When the generator succeeds, the new full code becomes unsaved content, and the
            // template is reloaded so the editors show it. If generation fails, nothing is stored
            // and the template is not reloaded.
            if (generator.TryGenerateFullMacroTemplateCode(ref generatedMacroCode))
            {
                _ContentStorage.StoreUnsavedContent(generatedMacroCode, template, "MacroTemplateCode");
                await LoadItem(template);
            }

            // Saving after the dialog saves CurrentItem through SaveCurrent, using whatever
            // content is stored for it at this point.
            if (m.TrySaving)
            {
                await SaveCurrent();
            }
        }

        #region Message-Handler

        protected override bool UpdateCollectionViewAfterImport() => true;

        /// <summary>
        /// The base handler runs before the null check, so only closing the advanced filter depends
        /// on the message being present.
        /// </summary>
        protected override void HandleImportHasFinishedMessage(object recipient, ImportHasFinishedMessage message)
        {
            base.HandleImportHasFinishedMessage(recipient, message);
            if (message == null) return;

            IsAdvancedFilterVisible = false;
        }

        protected override bool UpdateCollectionViewOnPackageInstall() => true;

        protected override bool UpdateCollectionViewOnPackageUninstall() => true;

        protected override void HandlePackageHasBeenInstalledMessage(object recipient, PackageHasBeenInstalledMessage message)
        {
            base.HandlePackageHasBeenInstalledMessage(recipient, message);
            IsAdvancedFilterVisible = false;
        }

        protected override void HandlePackageHasBeenUninstalledMessage(object recipient, PackageHasBeenUninstalledMessage message)
        {
            base.HandlePackageHasBeenUninstalledMessage(recipient, message);
            IsAdvancedFilterVisible = false;
        }
        /// <summary>
        /// Null-propagating chain: a missing package, install info or template list gives null
        /// instead of an empty list.
        /// </summary>
        protected override List<PMEntryBase>? GetPackageCollection(SiMon_Common.Models.InstalledPackage? package)
        {
            return package?.InstallInfo?.MacroTemplates?.OfType<PMEntryBase>()?.ToList();
        }

        #endregion


        // Perform certain events when an item from the list of params was modified
        private void ParamMenuItem_PropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            // Changes raised while an item is being loaded are ignored, so copying saved values
            // into the menu items does not count as an edit.
            if (_CurrentlyChangingItem || CurrentItem == null) return;
            if (sender is not SettingsMenuItem item) return;

            // Stores the values of all 10 menu items each time, not only the changed one. A
            // SelectedChoice that is not a string becomes null through the "as" cast.
            var valuesDictionary = _ParamMenuItems.ToDictionary(x => x.Key, x => x.Value.SelectedChoice as string);
            _ContentStorage.StoreUnsavedContent(valuesDictionary, CurrentItem, "ParamValues");

            TriggerParamsAreUnsaved = true;

            var description = $"{Resources.stored_val_in_unsaved_storage}";
            var debugString = string.Format(description,
                JsonConvert.SerializeObject(valuesDictionary));
            Debug.WriteLine(debugString);
        }

        /// <summary>
        /// Empties the code and IO XAML editors and resets the parameter menu items. The
        /// description and tooltip editors are left unchanged.
        /// </summary>
        protected override void ClearLoadedItem()
        {
            CurrentMacroCodeEditorText = "";
            CurrentIOsXamlEditorText = "";
            _ParamHelper.ResetMenuItemParamValues();
        }

        protected override async Task BeforeLoadItemCommand(clsMacroVorlage item)
        {
            // Clears the previous item's error tab first. SetCompileError only sets errors and
            // never clears them.
            SetCompileErrorsForCurrentItem(null);

            await Task.CompletedTask;
        }

        /// <summary>
        /// Order of loading: code, parameters, XAMLs, then the stored compile error. Setting the
        /// code editor runs SetMetaDataFromText, which can replace CurrentItem.MetaData from the
        /// code's meta block before SetXAMLs reads item.MetaData, when item is the current item.
        /// </summary>
        protected override async Task SetItemValues(clsMacroVorlage item)
        {
            SetMacroCode(item);
            SetMacroParams(item);
            SetXAMLs(item);
            SetCompileError(item);

            await Task.CompletedTask;
        }

        /// <summary>
        /// Unsaved code takes precedence over the saved MacroText, and its presence marks the code
        /// section as unsaved.
        /// </summary>
        private void SetMacroCode(clsMacroVorlage item)
        {
            var templateText = item.MacroText;


            string? content = null;
            if (_ContentStorage.TryGetUnsavedContent(item, "MacroTemplateCode", out content) && content != null)
            {
                templateText = content;
                MacroCodeIsUnsaved = true;
            }

            CurrentMacroCodeEditorText = templateText;
        }

        /// <summary>
        /// Fills the three XAML editors from the schemas named in the meta data, preferring unsaved
        /// schema text over bXAML. A named schema that is not cached puts a "Schema: ... not found"
        /// line into its editor instead.
        /// </summary>
        private void SetXAMLs(clsMacroVorlage item)
        {
            var schemaXAMLS = Cache.CachedSchemaXAML;
            string iosXaml = "";
            string descriptionXaml = "";
            string tooltipXaml = "";
            var metaData = item.MetaData;
            if (metaData != null)
            {
                // Disable XAML-tab if no meta data
                if (!string.IsNullOrWhiteSpace(metaData.DescriptionSchema + metaData.IOSchema + metaData.ToolTipSchema))
                    MetaDataSchemasSet = true;
                else
                {
                    MetaDataSchemasSet = false;
                    return;
                }

                string? content = null;
                var schemaXaml = Cache.CachedSchemaXAML.Where(x => x.sName == metaData.IOSchema).FirstOrDefault();
                if (schemaXaml != null)
                {
                    iosXaml = schemaXaml.bXAML;

                    if (_ContentStorage.TryGetUnsavedContent(schemaXaml, "XAML", out content) && content != null)
                    {
                        iosXaml = content;
                        IOsXAMLIsUnsaved = true;
                    }
                }
                else
                {
                    iosXaml = $"Schema: {metaData.IOSchema} not found";
                }

                content = null;
                var schemaXaml2 = Cache.CachedSchemaXAML.Where(x => x.sName == metaData.DescriptionSchema).FirstOrDefault();
                if (schemaXaml2 != null)
                {
                    descriptionXaml = schemaXaml2.bXAML;

                    if (_ContentStorage.TryGetUnsavedContent(schemaXaml2, "XAML", out content) && content != null)
                    {
                        descriptionXaml = content;
                        DescriptionXAMLIsUnsaved = true;
                    }
                }
                else
                {
                    descriptionXaml = $"Schema: {metaData.DescriptionSchema} not found";
                }


                content = null;
                var schemaXaml3 = Cache.CachedSchemaXAML.Where(x => x.sName == metaData.ToolTipSchema).FirstOrDefault();
                if (schemaXaml3 != null)
                {
                    tooltipXaml = schemaXaml3.bXAML;

                    if (_ContentStorage.TryGetUnsavedContent(schemaXaml3, "XAML", out content) && content != null)
                    {
                        tooltipXaml = content;
                        TooltipXAMLIsUnsaved = true;
                    }
                }
                else
                {
                    tooltipXaml = $"Schema: {metaData.ToolTipSchema} not found";
                }

            }
            else
            {
                MetaDataSchemasSet = false;
            }

            CheckForVisuUnsaved();

            CurrentIOsXamlEditorText = iosXaml;
            CurrentDescriptionXamlEditorText = descriptionXaml;
            CurrentTooltipXamlEditorText = tooltipXaml;

            // The split fields are also written by the IO editor setter through SetXAML. Here they
            // are set again explicitly, and a whitespace IO text clears both.
            if (iosXaml.IsNullOrWhiteSpace())
            {
                CurrentIOsXamlJsonOnly = "";
                CurrentIOsXamlXamlOnly = "";
            }
            else
            {
                CurrentIOsXamlXamlOnly = RegExHelper.RemoveComments(iosXaml);
                CurrentIOsXamlJsonOnly = RegExHelper.ExtractCommentContent(iosXaml);
            }
        }

        /// <summary>
        /// Splits combined IO editor text: the text with its comments removed becomes the XAML
        /// part, and the comment content becomes the JSON part.
        /// </summary>
        private void SetXAML(string xaml)
        {
            CurrentIOsXamlXamlOnly = RegExHelper.RemoveComments(xaml);
            CurrentIOsXamlJsonOnly = RegExHelper.ExtractCommentContent(xaml);
        }

        /// <summary>
        /// Reads the content storage rather than the flags. It follows the same rule as
        /// RevertItemChanges: schema XAML only counts when meta data exists and all three schemas
        /// are found.
        /// </summary>
        public bool HasUnsavedContent()
        {
            if (CurrentItem == null) { return false; }

            var metaData = CurrentItem.MetaData;
            if (metaData == null)
            {
                return (_ContentStorage.HasUnsavedChange<clsMacroVorlage, String>(CurrentItem, "MacroTemplateCode")
                    || _ContentStorage.HasUnsavedChange<clsMacroVorlage, Dictionary<int, string>>(CurrentItem, "ParamValues"));
            }

            var iosSchemaXaml = Cache.CachedSchemaXAML.Where(x => x.sName == CurrentItem.MetaData.IOSchema).FirstOrDefault();
            var descriptionSchemaXaml = Cache.CachedSchemaXAML.Where(x => x.sName == metaData.DescriptionSchema).FirstOrDefault();
            var tooltipSchemaXaml = Cache.CachedSchemaXAML.Where(x => x.sName == metaData.ToolTipSchema).FirstOrDefault();
            if (iosSchemaXaml == null || descriptionSchemaXaml == null || tooltipSchemaXaml == null)
            {
                return (_ContentStorage.HasUnsavedChange<clsMacroVorlage, String>(CurrentItem, "MacroTemplateCode")
                    || _ContentStorage.HasUnsavedChange<clsMacroVorlage, Dictionary<int, string>>(CurrentItem, "ParamValues"));
            }
            return (_ContentStorage.HasUnsavedChange<clsMacroVorlage, String>(CurrentItem, "MacroTemplateCode")
                || _ContentStorage.HasUnsavedChange<clsMacroVorlage, Dictionary<int, string>>(CurrentItem, "ParamValues")

                || _ContentStorage.HasUnsavedChange<clsSchemaXAML, String>(iosSchemaXaml, "XAML")
                || _ContentStorage.HasUnsavedChange<clsSchemaXAML, String>(descriptionSchemaXaml, "XAML")
                || _ContentStorage.HasUnsavedChange<clsSchemaXAML, String>(tooltipSchemaXaml, "XAML"));
        }

        /// <summary>
        /// Loads the saved parameter values first. Unsaved values stored for the item then
        /// overwrite them, and TriggerParamsAreUnsaved is raised.
        /// </summary>
        private void SetMacroParams(clsMacroVorlage item)
        {
            _ParamHelper.SetMenuItemValuesFromItemParamValues(item);
            Dictionary<int, string?>? unsavedDic = null;

            if (_ContentStorage.TryGetUnsavedContent(item, "ParamValues", out unsavedDic) && unsavedDic != null)
            {
                _ParamHelper.OverwriteMenuItemValues(unsavedDic);
                TriggerParamsAreUnsaved = true;
            }
        }

        private void SetCompileError(clsMacroVorlage item)
        {
            if (!_LastCompileErrors.ContainsKey(item)) return;

            SetCompileErrorsForCurrentItem(_LastCompileErrors[item]);
        }


        protected override async Task SaveCurrentItem(clsMacroVorlage item)
        {
            await SaveItem(item);
        }

        /// <summary>
        /// Moves each piece of stored content onto its object and removes it from the storage: code
        /// into MacroText, each parameter through SetParamValue, and each found schema's XAML into
        /// bXAML. With notify false, as SaveAllItems uses it, the toast and the saved messages are
        /// skipped.
        /// </summary>
        private async Task SaveItem(clsMacroVorlage? item, bool notify = true)
        {
            if (item == null) { return; }
            string? unsavedString = null;
            if (_ContentStorage.TryGetUnsavedContent(item, "MacroTemplateCode", out unsavedString) && unsavedString != null)
            {
                item.MacroText = unsavedString;
                _ContentStorage.RevertUnsavedContent<clsMacroVorlage, String>(item, "MacroTemplateCode");
            }

            Dictionary<int, string?>? unsavedDic = null;
            if (_ContentStorage.TryGetUnsavedContent(item, "ParamValues", out unsavedDic) && unsavedDic != null)
            {
                foreach (var paramKeyVal in unsavedDic)
                {
                    var paramID = paramKeyVal.Key;
                    var paramValue = paramKeyVal.Value;
                    item.SetParamValue(paramID, paramValue);
                }
                _ContentStorage.RevertUnsavedContent<clsMacroVorlage, Dictionary<int, string>>(item, "ParamValues");
            }

            if (item.MetaData != null)
            {
                unsavedString = null;
                var schemaXaml = Cache.CachedSchemaXAML.Where(x => x.sName == item.MetaData.IOSchema).FirstOrDefault();
                if (schemaXaml != null)
                {
                    // For schemas the stored text is taken without a null check, unlike the code
                    // and parameter branches above.
                    if (_ContentStorage.TryGetUnsavedContent(schemaXaml, "XAML", out unsavedString))
                    {
                        schemaXaml.bXAML = unsavedString;
                        _ContentStorage.RevertUnsavedContent<clsSchemaXAML, String>(schemaXaml, "XAML", true);
                    }
                }
                unsavedString = null;
                var schemaXaml2 = Cache.CachedSchemaXAML.Where(x => x.sName == item.MetaData.DescriptionSchema).FirstOrDefault();
                if (schemaXaml2 != null)
                {
                    if (_ContentStorage.TryGetUnsavedContent(schemaXaml2, "XAML", out unsavedString))
                    {
                        schemaXaml2.bXAML = unsavedString;
                        _ContentStorage.RevertUnsavedContent<clsSchemaXAML, String>(schemaXaml2, "XAML", true);
                    }
                }
                unsavedString = null;
                var schemaXaml3 = Cache.CachedSchemaXAML.Where(x => x.sName == item.MetaData.ToolTipSchema).FirstOrDefault();
                if (schemaXaml3 != null)
                {
                    if (_ContentStorage.TryGetUnsavedContent(schemaXaml3, "XAML", out unsavedString))
                    {
                        schemaXaml3.bXAML = unsavedString;
                        _ContentStorage.RevertUnsavedContent<clsSchemaXAML, String>(schemaXaml3, "XAML", true);
                    }
                }
            }

            item.HasUnsavedChanges = false;

            // Flags only describe the loaded item, so saving a template in the background leaves
            // them alone.
            if (IsItemLoaded(item))
            {
                await ResetUnsavedFlags();
            }

            if (notify)
            {
                await _MessageService.SendToastMessage(OutputStringHelper.SingleItemSavedMessage(TypeDescription));
                await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.MacroTemplate, item, false);
                await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.XamlSchema, item, false);
            }
        }

        /// <summary>
        /// Saves every template that has stored code or parameter values. Distinct keeps a template
        /// that has both from being saved twice. A template whose only pending edit is schema XAML
        /// is not listed, because that text is stored under the schema object. The method needs a
        /// selected item to start, even though it is not limited to it.
        /// </summary>
        protected override async Task SaveAllItems()
        {
            if (CurrentItem == null) { return; }
            List<clsMacroVorlage> unsavedMacroTextItems = _ContentStorage.GetUnsavedItems<string, clsMacroVorlage>("MacroTemplateCode");
            List<clsMacroVorlage> unsavedParamItems = _ContentStorage.GetUnsavedItems<Dictionary<int, string>, clsMacroVorlage>("ParamValues");
            List<clsMacroVorlage> uniqueUnsavedMacroTemplateItems = unsavedMacroTextItems.Concat(unsavedParamItems).Distinct().ToList();

            foreach (var unsavedItem in uniqueUnsavedMacroTemplateItems)
            {
                await SaveItem(unsavedItem, false);
            }

            await _MessageService.SendToastMessage(OutputStringHelper.AllItemsSavedMessage(TypeDescription));
            await _MessageService.SendItemsHaveBeenSavedMessage(SavableContent.MacroTemplate);
        }

        public async Task SaveCurrent()
        {
            if (CurrentItem == null) { return; }
            await SaveItem(CurrentItem);
        }
        public async Task SaveAll()
        {
            await SaveAllItems();
        }

        /// <summary>
        /// Creates a template with the given name. It returns null when AddNewItemToCache rejects
        /// it, either because the name is a duplicate or because it is not valid.
        /// </summary>
        protected async override Task<clsMacroVorlage?> AddNewItemToCache(string identifier)
        {
            clsMacroVorlage item = new clsMacroVorlage { sName = identifier };
            bool added = await AddNewItemToCache(item);
            return added ? item : null;
        }
        /// <summary>
        /// The duplicate check runs before the name rule. Both send their own user message, so a
        /// rejected name reports exactly one reason.
        /// </summary>
        protected async override Task<bool> AddNewItemToCache(clsMacroVorlage item)
        {
            string identifier = item.GetIdentifier();
            bool contains = await CollectionContainsItemWithIdentifier(identifier, true);
            if (contains) { return false; }

            bool validIdentifier = await IsIdentifierValid(identifier, true);
            if (!validIdentifier) { return false; }

            _Cache.CachedMacroVorlagen.Add(item);
            return true;
        }

        /// <summary>
        /// The notification states the failed name and the rule text from the name service, but
        /// only when sendMessage is true.
        /// </summary>
        protected override async Task<bool> IsIdentifierValid(string identifier, bool sendMessage = false)
        {
            if (!_ValidItemNameService.IsValidMacroTemplateName(identifier))
            {
                string ruleString = _ValidItemNameService.GetValidMacroTemplateNameRule();
                if (sendMessage) await _MessageService.SendNotification("Macro template name is not valid", $"\"{identifier}\" is not a valid identifier for a macro template. {Environment.NewLine}Rule: {ruleString}");
                return false;
            }
            return true;
        }

        /// <summary>
        /// Reacts only to changes of the full code text. All other property changes of this view
        /// model pass through without effect.
        /// </summary>
        private void UpdateSeparateViews(object? sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(CurrentMacroCodeEditorText))
            {
                SetMetaDataFromText();
            }
        }

        // This function is to display only the code and only the meta data from the current macro code to the user
        public void SetMetaDataFromText()
        {
            string codeMetaDataText = "";
            string onlyCodeText = "";
            try
            {
                clsMacroTemplateMetaDataParser.TryGetMetaStringFromMacroCode(CurrentMacroCodeEditorText, ref codeMetaDataText, ref onlyCodeText);
                if (!string.IsNullOrWhiteSpace(codeMetaDataText))
                {
                    // Strips the six-character "'meta:" prefix that the line below adds back. The
                    // JSON in between is pretty-printed.
                    codeMetaDataText = codeMetaDataText.Remove(0, 6);
                    var temp = JsonConvert.DeserializeObject<clsMacroTemplateMetaData>(codeMetaDataText);
                    if (temp != null)
                    {
                        codeMetaDataText = "'meta:" + JsonConvert.SerializeObject(temp, Formatting.Indented);
                    }
                    // A JSON text of null deserializes to null, and that null is assigned to
                    // MetaData.
                    if (CurrentItem != null) CurrentItem.MetaData = temp;
                }
            }
            catch { }
            CurrentMacroEditorOnlyMetaDataText = codeMetaDataText;
            CurrentMacroEditorOnlyCodeText = onlyCodeText;
        }

        /// <summary>
        /// Called from the timer tick. The returned Task is already complete, so nothing is lost by
        /// not awaiting it.
        /// </summary>
        private void ParseIOXaml()
        {
            PreviewIOsXaml();
        }

        private readonly System.Windows.Threading.DispatcherTimer _Timer;

        /// <summary>
        /// Remaining ticks before the preview is rebuilt. The IO editor setter sets it to 2, and
        /// each tick lowers it by one until it reaches 0.
        /// </summary>
        private int _CountdownTillParse = 0;

        /// <summary>
        /// At 0 the preview is rebuilt and the timer stops, leaving the countdown at 0, so the next
        /// edit again parses after a single tick.
        /// </summary>
        private void DispatcherTimer_Tick(object sender, EventArgs e)
        {
            if (_CountdownTillParse == 0)
            {
                ParseIOXaml();
                _Timer.Stop();
            }
            else
                _CountdownTillParse--;
        }
    }
}
