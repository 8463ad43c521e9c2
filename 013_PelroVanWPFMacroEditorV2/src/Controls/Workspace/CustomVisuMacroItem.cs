/*
 * Builds a workspace macro item whose visual comes from a XAML schema, with input and output
 * elements placed around it. The constructor stores the caches, the optional schema and the
 * socket, then runs UpdateVisuals. UpdateVisuals creates the IO elements from the template
 * metadata, reusing cached IO data where given. It places them using JSON found in the schema XAML
 * and parses the schema body into ParsedContent. The IO grid only exists after OnApplyTemplate, so
 * UpdateVisuals runs again there to place the elements. Header and footer visibility follow the
 * editor status and whether parsing succeeded, and a refresh message re-parses the content.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using Newtonsoft.Json;
using Simon_MobileAppWebsocketVBHandler;
using SimonVis;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using SiMon_XAML_DLL;

namespace PelroVan.WPF.MacroEditorV2.Controls.Workspace;

[DebuggerDisplay("Macro Item {GeneratedSName} (UsedMacroTemplate.sName)")]
public partial class CustomVisuMacroItem : MacroItemBase, IIOElementContainer, IEditorItem, ICleanUp, IRecipient<RefreshNewCustomVisuMacrosMessage>
{
    /// <summary>
    /// When schema is passed, content XAML is taken from it directly instead of being looked up in
    /// the cache by the template's IOSchema name; viewerCache is only used for lazy parsing.
    /// </summary>
    public CustomVisuMacroItem(clsMacroVorlage template, clsMacroTemplateMetaDataParser parser, IEditorMacroSNameGenerator sNameGenerator, clsCacheBase cache, ILogger logger, IWebsocket socket, IMessenger messenger,
        string macroSName = null, List<IOItemData> cachedInputs = null, List<IOItemData> cachedOutputs = null, clsCacheBase viewerCache = null, clsSchemaXAML schema = null, bool parseLazy = true,
        bool isReadOnly = false)
        : base(template, parser, sNameGenerator, logger, messenger, macroSName, cachedInputs, cachedOutputs, isReadOnly)
    {
        MinWidth = 200;

        HorizontalAlignment = HorizontalAlignment.Left;
        VerticalAlignment = VerticalAlignment.Top;

        _Cache = cache;
        _ViewerCache = viewerCache;
        _Schema = schema;
        _ParseLazy = parseLazy;
        _Socket = socket;
        _XamlParserService = new DefaultXamlParserService(ControlMessenger, logger);
        // At this point the template is not applied, so IOs is still null and ParseIOs returns
        // early; the elements are created but not yet placed.
        UpdateVisuals(MetaData, cachedInputs, cachedOutputs);
    }

    private readonly IXamlParserService _XamlParserService;

    private readonly clsCacheBase _Cache;

    private readonly IWebsocket _Socket;

    private readonly clsCacheBase _ViewerCache;

    private readonly clsSchemaXAML _Schema;

    private readonly bool _ParseLazy;

    /// <summary>
    /// Set by ParseContentFromXAML and cleared by UiElement_Loaded when the display reports a XAML
    /// issue; CurrentStatusChanged reads it to decide whether an idle item hides its header and
    /// footer.
    /// </summary>
    private bool _XamlParsedSuccessfully = false;

    [ObservableProperty]
    private object _ParsedContent;

    [ObservableProperty]
    private Grid _InputControl;

    [ObservableProperty]
    private Grid _OutputControl;

    [ObservableProperty]
    private Grid _Header;

    [ObservableProperty]
    private Grid _Footer;

    [ObservableProperty]
    private Grid _IOs;

    [ObservableProperty]
    private bool _HasIssues;

    [ObservableProperty]
    private string _IssueText = "";

    [ObservableProperty]
    private bool _IsInView;

    [ObservableProperty]
    private bool _HasBeenInView;

    /// <summary>
    /// HasBeenInView latches: it becomes true the first time IsInView turns true, and nothing in
    /// this class sets it back.
    /// </summary>
    partial void OnIsInViewChanged(bool value)
    {
        if (!value) return;
        HasBeenInView = true;
    }

    /// <summary>
    /// Template parts are looked up first so that the final UpdateVisuals call finds the IO grid
    /// and ParseIOs can add the elements to it.
    /// </summary>
    public override void OnApplyTemplate()
    {
        base.OnApplyTemplate();

        RegisterContentGrid();
        RegisterMacroContextMenu();

        Header = Template.FindName("PART_Header", this) as Grid;
        Footer = Template.FindName("PART_Footer", this) as Grid;

        if (Template.FindName("PART_HeaderThumb", this) is Thumb headerThumb)
            AddDefaultThumbEventHandler(headerThumb);

        if (Template.FindName("PART_FooterThumb", this) is Thumb footerThumb)
            AddDefaultThumbEventHandler(footerThumb);

        // A read-only item keeps the context menu part but collapses it.
        if (Template.FindName("PART_ContextMenu", this) is ContextMenu contextMenu && _IsReadOnly)
            contextMenu.Visibility = Visibility.Collapsed;

        if (Template.FindName("PART_ContentThumb", this) is Thumb contentThumb)
        {
            contentThumb.MouseDoubleClick += Container_MouseDoubleClick;
            contentThumb.MouseUp += ContentThumb_MouseUp;
            AddDefaultThumbEventHandler(contentThumb);
        }

        IOs = Template.FindName("PART_IOGrid", this) as Grid;

        // Cached lists are only reused when the base reports them present; otherwise null makes
        // CreateIOs start fresh.
        var cachedInputs = HasCachedInputs ? CachedInputs : null;
        var cachedOutputs = HasCachedOutputs ? CachedOutputs : null;
        UpdateVisuals(MetaData, cachedInputs, cachedOutputs);
    }

    private void ContentThumb_MouseUp(object sender, MouseButtonEventArgs e)
    {
        // Resets Handled so the mouse-up keeps routing to later handlers even if the thumb marked
        // it handled.
        e.Handled = false;
    }

    [RelayCommand]
    private async Task ToggleActive()
    {
        await ToggleMacro();
    }

    /// <summary>
    /// For example, an item with an empty MacroSName on template "X" gives "CustomVisuMacroItem
    /// (&lt;no name&gt;) based on X".
    /// </summary>
    public override string ItemDescription =>
        $"{nameof(CustomVisuMacroItem)} ({(string.IsNullOrWhiteSpace(Data?.MacroSName) ? "<no name>" : Data.MacroSName)}) based on {UsedMacroTemplate.sName}";

    /// <summary>
    /// Returns null when no name generator is set. Copies from the preview layer keep valid cached
    /// IO data; any other copy gets fresh IO data with new IDs, so the two items share no IO IDs.
    /// </summary>
    public override EditorWorkspaceItem CreateNewInstance(bool fromPreviewLayer = true)
    {
        if (SNameGenerator is not { } generator) return null;
        var template = UsedMacroTemplate;
        var cachedInputs = CachedInputs;
        var cachedOutputs = CachedOutputs;
        var parser = Parser;
        var needsNewData = !fromPreviewLayer;
        var newCachedInputs = ValidateCachedInputs(cachedInputs, needsNewData);
        var newCachedOutputs = ValidateCachedOutputs(cachedOutputs, needsNewData);
        if (needsNewData)
        {
            GiveNewIDsForCachedIOs(newCachedInputs);
            GiveNewIDsForCachedIOs(newCachedOutputs);
        }

        // The new item gets no name, no viewer cache and no explicit schema, and always parses
        // lazily. CopiedFrom keeps pointing at the first source, so a copy of a copy refers to the
        // original item.
        var item = new CustomVisuMacroItem(template, parser, generator, _Cache, _Logger, _Socket, Messenger, null, newCachedInputs, newCachedOutputs,
            null, null, true, _IsReadOnly)
        {
            ControlMessenger = ControlMessenger,
            CopiedFrom = CopiedFrom ?? this,
        };

        return item;
    }

    private List<IOItemData> ValidateCachedInputs(List<IOItemData> cachedInputs, bool createNewData)
    {
        // The cache is rebuilt from the current elements when it is missing, when its count no
        // longer matches, or when new data is forced. For example, 3 cached entries against 4
        // current inputs give 4 new entries.
        if (cachedInputs == null || cachedInputs.Count != _CurrentInputs.Count || createNewData)
            return _CurrentInputs.Select(x => new IOItemData(x)).ToList();

        return cachedInputs;
    }

    private List<IOItemData> ValidateCachedOutputs(List<IOItemData> cachedOutputs, bool createNewData)
    {
        // Same rule as for inputs: a null cache, a count mismatch or forced new data rebuilds the
        // list from the current output elements.
        if (cachedOutputs == null || cachedOutputs.Count != _CurrentOutputs.Count || createNewData)
            return _CurrentOutputs.Select(x => new IOItemData(x)).ToList();

        return cachedOutputs;
    }

    /// <summary>
    /// Overwrites each entry's ID in place with a new GUID string; a null list is ignored.
    /// </summary>
    private static void GiveNewIDsForCachedIOs(List<IOItemData> ioItemDatas)
    {
        if (ioItemDatas == null) return;

        ioItemDatas.ForEach(x => { x.ID = Guid.NewGuid().ToString(); });
    }

    public override void CopySettings(EditorWorkspaceItem itemToCopyFrom)
    {
        if (itemToCopyFrom is not CustomVisuMacroItem copiedItem) return;
        CopySettings(copiedItem);
    }

    /// <summary>
    /// Both lists are cleared before being refilled, so the second call from OnApplyTemplate
    /// replaces the elements made in the constructor instead of appending to them.
    /// </summary>
    private void UpdateVisuals(clsMacroTemplateMetaData meta, List<IOItemData> cachedInputs = null, List<IOItemData> cachedOutputs = null)
    {
        var inputDKs = meta.InputDKs;
        var inputs = CreateIOs(inputDKs, IOElementType.Input, cachedInputs);
        foreach (var input in inputs)
        {
            // Each element's background colour is refreshed before it is stored.
            input.UpdateCurrentBackgroundColor();
        }

        _CurrentInputs.Clear();
        _CurrentInputs.AddRange(inputs);

        var outputDKs = meta.OutputDKs;
        var outputs = CreateIOs(outputDKs, IOElementType.Output, cachedOutputs);
        foreach (var output in outputs)
        {
            output.UpdateCurrentBackgroundColor();
        }

        _CurrentOutputs.Clear();
        _CurrentOutputs.AddRange(outputs);

        // Placement runs before the content is parsed; both read the same schema name from the
        // template metadata.
        ParseIOs();
        ParseContentFromXAML();
    }

    private void ParseContentFromXAML()
    {
        try
        {
            // When no schema is passed and the cache has none with this name, xaml stays empty,
            // TryParseXaml returns false and the item counts as not parsed.
            string ioSchemaName = UsedMacroTemplate.MetaData.IOSchema;
            string xaml = "";
            if (_Schema != null)
            {
                xaml = _Schema.bXAML;
            }
            else
            {
                var schema = _Cache.CachedSchemaXAML.FirstOrDefault(x => x.sName == ioSchemaName);
                if (schema != null)
                {
                    xaml = schema.bXAML;
                }
            }

            // Only a XamlDisplay result is accepted. When TryParseXaml returns false,
            // ParsedContent keeps its previous value.
            if (TryParseXaml(out var parsedXaml, xaml, false, _ParseLazy) && parsedXaml is XamlDisplay res)
            {
                res.Loaded += UiElement_Loaded;
                ParsedContent = res;
                // An eagerly parsed display is marked in view at once, which also sets
                // HasBeenInView.
                if (!_ParseLazy)
                    IsInView = true;

                _XamlParsedSuccessfully = true;
            }
            else
            {
                _XamlParsedSuccessfully = false;
            }
        }
        catch (Exception ex)
        {
            // On an exception the success flag keeps its previous value.
            _Logger?.LogError(ex);
            SendActivity(ex.Message, MessagePriority.Error);
        }
    }

    protected override IOElement CreateInput() => new CustomInputElement(_IsReadOnly);
    protected override IOElement CreateOutput() => new CustomOutputElement(_IsReadOnly);

    /// <summary>
    /// Reads placement data only from the cached schema, not from an explicitly passed one. The
    /// JSON is the comment content extracted from the schema XAML.
    /// </summary>
    private void ParseIOs()
    {
        try
        {
            var container = IOs;
            if (container == null) return;

            string ioSchemaName = UsedMacroTemplate.MetaData.IOSchema;
            string json = "";
            string xaml = "";
            var schemaQuery = _Cache.CachedSchemaXAML.Where(x => x.sName == ioSchemaName);
            if (schemaQuery != null)
            {
                if (schemaQuery.Any())
                {
                    xaml = schemaQuery.First().bXAML;
                    json = RegExHelper.ExtractCommentContent(xaml);
                }
            }

            // An empty string deserializes to null, so a missing schema or missing comment ends
            // here without error.
            var metaData = JsonConvert.DeserializeObject<List<CustomIOMetaData>>(json);
            if (metaData == null) return;

            foreach (var dk in metaData)
            {
                if (dk.IOType == IOElementType.Input)
                {
                    // Matching is by name, and every current input with that name is placed, not
                    // only the first.
                    foreach (var input in _CurrentInputs)
                    {
                        if (input.IOName != dk.Name)
                            continue;

                        var io = (IOElement)input;
                        io.Degree = dk.Angle;
                        io.HorizontalAlignment = HorizontalAlignment.Left;
                        io.VerticalAlignment = VerticalAlignment.Top;
                        // The element is offset from the stored point, e.g. X=100 and Y=50 give a
                        // margin of 81,31.
                        io.Margin = new Thickness(dk.X - 19, dk.Y - 19, 0, 0);
                        io.IsConnectorLineVisible = dk.ShowLine;
                        io.LengthMultiplier = dk.LengthMultiplier;
                        container.Children.Add(io);
                    }
                }
                else if (dk.IOType == IOElementType.Output)
                {
                    foreach (var output in _CurrentOutputs)
                    {
                        if (output.IOName != dk.Name)
                            continue;

                        var io = (IOElement)output;

                        io.Degree = dk.Angle;
                        io.HorizontalAlignment = HorizontalAlignment.Left;
                        io.VerticalAlignment = VerticalAlignment.Top;
                        io.Margin = new Thickness(dk.X - 19, dk.Y - 19, 0, 0);
                        io.IsConnectorLineVisible = dk.ShowLine;
                        io.LengthMultiplier = dk.LengthMultiplier;
                        container.Children.Add(io);
                    }
                }
            }
        }
        catch (Exception ex)
        {
            _Logger?.LogError(ex);
            SendActivity(ex.Message, MessagePriority.Error);
        }
    }

    /// <summary>
    /// Runs once per display because it unsubscribes itself. A display reporting an issue is fixed
    /// at 500 by 500, and the flag is cleared so the header and footer stay visible.
    /// </summary>
    private void UiElement_Loaded(object sender, RoutedEventArgs e)
    {
        if (sender is not XamlDisplay xamlDisplay) return;
        xamlDisplay.Loaded -= UiElement_Loaded;

        if (!xamlDisplay.HasXamlIssue) return;

        xamlDisplay.Height = 500;
        xamlDisplay.Width = 500;

        _XamlParsedSuccessfully = false;
    }

    /// <summary>
    /// Returns true only when a non-null result was produced and, for a XamlDisplay, it carries no
    /// exception content. An empty or whitespace string returns false without parsing.
    /// </summary>
    private bool TryParseXaml(out object parsedXaml, string xaml, bool parseRegularString = false, bool parseLazy = false)
    {
        parsedXaml = null;

        try
        {
            if (string.IsNullOrWhiteSpace(xaml)) return false;

            if (parseRegularString)
            {
                // The plain-string path wraps the text in a Grid without any placeholder
                // substitution.
                var xamlStr = "<Grid>" + xaml + "</Grid>";
                parsedXaml = _XamlParserService.ParseXamlString(xamlStr);
            }
            else
            {
                // Every $name$ placeholder, in any letter case, becomes this item's generated name
                // before parsing.
                xaml = xaml.Replace("$name$", GeneratedSName, StringComparison.InvariantCultureIgnoreCase);

                var xamlStr = "<Grid>" + xaml + "</Grid>";
                var result = parseLazy
                    ? _XamlParserService.ParseXamlSchemaLazy(_Cache, _ViewerCache, xamlStr, _Logger, true, true, _Socket)
                    : _XamlParserService.ParseXamlSchema(_Cache, xamlStr, _Logger, true, true, _Socket);

                if (result is XamlDisplay xamlDisplay)
                {
                    xamlDisplay.ClipToBounds = true;

                    parsedXaml = xamlDisplay;
                    // The display is still returned through parsedXaml, but the false result makes
                    // the caller treat it as failed.
                    if (!string.IsNullOrWhiteSpace(xamlDisplay.XamlExceptionContent)) return false;
                }
            }

            // A result that is not a XamlDisplay leaves parsedXaml null, so schema parsing of any
            // other type fails.
            return parsedXaml != null;
        }
        catch (Exception ex)
        {
            _Logger?.LogError(ex);
            SendActivity(ex.Message, MessagePriority.Error);
            return false;
        }
    }

    /// <summary>
    /// Cleanup is limited to the IO elements.
    /// </summary>
    public void CleanUp()
    {
        CleanIOs();
    }

    public override bool DoesFilterStringMatch(string filter)
    {
        return DoesMacroFilterMatch(filter);
    }

    /// <summary>
    /// Both template parts must exist. Idle hides them only after a successful parse, Selected
    /// always hides them, Hovered shows them, and any other status leaves them unchanged.
    /// </summary>
    public override void CurrentStatusChanged(EditorItemStatus oldValue, EditorItemStatus newValue)
    {
        var header = Header;
        var footer = Footer;
        if (header is null) return;
        if (footer is null) return;

        switch (newValue)
        {
            case EditorItemStatus.Idle:
                if (_XamlParsedSuccessfully)
                {
                    header.Visibility = Visibility.Hidden;
                    footer.Visibility = Visibility.Hidden;
                }
                break;
            case EditorItemStatus.Selected:
                header.Visibility = Visibility.Hidden;
                footer.Visibility = Visibility.Hidden;
                break;
            case EditorItemStatus.Hovered:
                footer.Visibility = Visibility.Visible;
                header.Visibility = Visibility.Visible;
                break;
        }
    }

    /// <summary>
    /// Items without outputs ignore the message; otherwise only the content is re-parsed, and IO
    /// placement is not redone.
    /// </summary>
    public void Receive(RefreshNewCustomVisuMacrosMessage message)
    {
        if(_CurrentOutputs.Count == 0) return;
        ParseContentFromXAML();
    }
}
