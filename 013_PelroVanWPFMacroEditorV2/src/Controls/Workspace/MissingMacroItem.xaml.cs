/*
 * Shows a workspace macro item whose template cannot be found, rebuilding its input and output
 * connectors only from cached IO data and flagging each as unusable. The constructor copies the
 * display name and ID, then UpdateVisuals builds the InputControl and OutputControl grids and
 * calls UpdateIONames to lay out name labels in IONameGrid. The private lists _CurrentInputs and
 * _CurrentOutputs are the shared state: ReorderIOs sorts them by Position and rebuilds the grids,
 * GetInputs and GetOutputs return them, and CleanUp detaches the handlers attached when the
 * elements were created. Mouse enter and leave on an element are raised again as this item's own
 * events.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using Newtonsoft.Json;
using SiMon_Common.EventArguments;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Models;
using SiMon_Classes;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.MacroEditorV2.Controls.Workspace;

/// <summary>
/// Interaction logic for MissingMacroItem.xaml
/// This is the visual representation of a macro item whose template is missing
/// </summary>
[System.Diagnostics.DebuggerDisplay("Missing Macro Item {ItemDescription}")]
public partial class MissingMacroItem : EditorWorkspaceItem, IIOElementContainer
{
    #region Properties
    /// <summary>
    /// The toolkit generates a public Data property with change notification; the constructor here
    /// does not assign it, so while it is null ItemDescription shows "&lt;no name&gt;" for both
    /// parts.
    /// </summary>
    [ObservableProperty]
    private MacroItemData _Data;

    /// <summary>
    /// Replaced with a new Grid by UpdateVisuals and ReorderIOs rather than edited in place; the
    /// generated setter raises change notification so anything bound to it sees the new grid.
    /// </summary>
    [ObservableProperty]
    Grid _InputControl;

    [ObservableProperty]
    Grid _OutputControl;

    [ObservableProperty]
    string _MacroToolTip;

    /// <summary>
    /// These events are raised with this item as sender and the affected element wrapped in
    /// IOElementEventArgs.
    /// </summary>
    public event EventHandler<IOElementEventArgs> IOElementSelected;
    public event EventHandler<IOElementEventArgs> IOElementMouseEnter;
    public event EventHandler<IOElementEventArgs> IOElementMouseLeave;

    /// <summary>
    /// Each read builds a new RelayCommand that can always execute and runs ReorderIOs.
    /// </summary>
    public ICommand ReorderIOsCommand
    {
        get => new RelayCommand(ReorderIOs, () => true);
    }

    /// <summary>
    /// For example, MacroSName "Pump" and a blank template name give "MissingMacroItem (Pump) based
    /// on &lt;no name&gt;"; the debugger display uses this text.
    /// </summary>
    public string ItemDescription => $"MissingMacroItem ({(string.IsNullOrWhiteSpace(Data?.MacroSName) ? "<no name>" : Data.MacroSName)}) based on {(string.IsNullOrWhiteSpace(Data?.MacroTemplateSName) ? "<no name>" : Data.MacroTemplateSName)}";

    /// <summary>
    /// GetInputs and GetOutputs return these same list instances, so callers see later clears,
    /// refills and sorts.
    /// </summary>
    private readonly List<IIOElement> _CurrentInputs = [];
    private readonly List<IIOElement> _CurrentOutputs = [];

    [ObservableProperty]
    private string _DisplayName = "";
    #endregion

    /// <summary>
    /// Without cachedInputs or cachedOutputs, CreateIOs returns an empty list for that side, so no
    /// connectors appear there, while UpdateIONames still reserves three label rows.
    /// </summary>
    public MissingMacroItem(MacroItemData itemData, List<Models.IOItemData>? cachedInputs = null, List<Models.IOItemData>? cachedOutputs = null)
    {
        InitializeComponent();

        MacroToolTip = "The macro template for this item is missing";

        DisplayName = itemData.DisplayName;

        // Copies the item's ID so this placeholder keeps the identity of the macro item it
        // represents.
        ID = itemData.ID;

        UpdateVisuals(itemData, cachedInputs, cachedOutputs);
    }

    public override EditorWorkspaceItem? CreateNewInstance(bool fromPreviewLayer = true)
    {
        return null;
    }

    public override void CopySettings(EditorWorkspaceItem itemToCopyFrom)
    {
    }

    /// <summary>
    /// The old grids are cleared first because a WPF element can have only one parent panel, and
    /// adding it to the new grid while still attached would throw.
    /// </summary>
    public override void ReorderIOs()
    {
        OrderCollection(_CurrentInputs);
        OrderCollection(_CurrentOutputs);

        // OfType keeps only concrete IOElement controls, which is what CreateIOContainer needs;
        // other IIOElement implementations stay in the lists but are not placed in the grids.
        List<IOElement> currentInputElements = [.. _CurrentInputs.OfType<IOElement>()];
        List<IOElement> currentOutputElements = [.. _CurrentOutputs.OfType<IOElement>()];

        InputControl?.Children.Clear();
        OutputControl?.Children.Clear();

        InputControl = CreateIOContainer(currentInputElements);
        OutputControl = CreateIOContainer(currentOutputElements);

        UpdateIONames();
    }

    /// <summary>
    /// The list is copied before sorting because OrderBy is lazy: enumerating it over the original
    /// after Clear would yield nothing. OrderBy is stable, so positions 2, 0, 1 become 0, 1, 2 and
    /// equal positions keep their order.
    /// </summary>
    private void OrderCollection(List<IIOElement> collection)
    {
        List<IIOElement> cachedItems = [.. collection];
        IOrderedEnumerable<IIOElement> sorted = cachedItems.OrderBy(x => x.Position);
        collection.Clear();
        collection.AddRange(sorted);
    }

    /// <summary>
    /// Inputs and outputs go through the same steps: create from cache, refresh background, replace
    /// the list contents, wrap in a new grid. UpdateIONames runs last because it reads both lists.
    /// </summary>
    private void UpdateVisuals(MacroItemData data, List<Models.IOItemData>? cachedInputs = null, List<Models.IOItemData>? cachedOutputs = null)
    {
        #region Inputs
        Dictionary<string, string> inputs = data.Inputs;

        List<IOElement> inputIOs = CreateIOs(data, inputs, IOElementType.Input, cachedInputs);

        foreach (IOElement inputIO in inputIOs)
        {
            inputIO.UpdateCurrentBackgroundColor();
        }

        _CurrentInputs.Clear();
        _CurrentInputs.AddRange(inputIOs);

        InputControl = CreateIOContainer(inputIOs);
        #endregion

        #region Outputs
        Dictionary<string, string> outputs = data.Outputs;
        List<IOElement> outputIOs = CreateIOs(data, outputs, IOElementType.Output, cachedOutputs);
        foreach (IOElement outputIO in outputIOs)
        {
            outputIO.UpdateCurrentBackgroundColor();
        }

        _CurrentOutputs.Clear();
        _CurrentOutputs.AddRange(outputIOs);

        OutputControl = CreateIOContainer(outputIOs);
        #endregion

        UpdateIONames();
    }

    /// <summary>
    /// The result follows the order of the item's id-to-name dictionary and includes only ids
    /// present in the cache; the label comes from the cached IOName, not the dictionary value.
    /// Inputs a, b, c with a cache holding a and c give two elements.
    /// </summary>
    private List<IOElement> CreateIOs(MacroItemData data, Dictionary<string, string> ioList, IOElementType ioType, List<Models.IOItemData>? cachedItems = null)
    {
        List<IOElement> items = [];

        if (cachedItems == null) return items;

        foreach (var (id, ioName) in ioList)
        {
            // With duplicate cached IDs, only the first match is used.
            var cachedData = cachedItems?.FirstOrDefault(x => x.ID == id);
            if (cachedData == null) continue;

            var ioElement = CreateIOFromCachedData(cachedData);
            if (ioElement != null)
            {
                ioElement.IsUnusable = true;

                items.Add(ioElement);
            }
        }

        return items;
    }

    /// <summary>
    /// The control type comes from the cached IOElementType; any other value returns null and the
    /// caller skips the entry. A null ID throws ArgumentException, which leaves the constructor.
    /// </summary>
    private IOElement? CreateIOFromCachedData(Models.IOItemData cachedData)
    {
        IOElement? element = cachedData.IOElementType switch
        {
            IOElementType.Input => new InputElement(),
            IOElementType.Output => new OutputElement(),
            _ => null
        };

        if (element != null)
        {
            var id = cachedData.ID;
            var name = cachedData.IOName;
            var header = cachedData.Header;

            if (id == null) throw new ArgumentException("ID was null");

            element.DisplayName = header;
            element.ID = id;
            element.IOName = name;
            element.IODKType = cachedData.IODKType;
            element.IOParent = this;
            element.IOElementType = cachedData.IOElementType;
            element.IsRequired = cachedData.IsRequired;
            element.IsHidden = cachedData.IsHidden;
            element.IsPlaceholder = cachedData.IsPlaceholder;
            element.Position = cachedData.Position;

            // Hidden entries are collapsed but stay in the lists; UpdateIONames also leaves hidden
            // inputs out when placing labels.
            element.Visibility = cachedData.IsHidden ? Visibility.Collapsed : Visibility.Visible;

            // These are the subscriptions CleanUp removes; until then each element holds a
            // reference back to this item.
            element.IOElementMouseDown += IOElementMouseDownHandler;
            element.IOElementMouseEnter += IOElementMouseEnterHandler;
            element.IOElementMouseLeave += IOElementMouseLeaveHandler;

            return element;
        }

        return null;
    }

    /// <summary>
    /// Senders that are not IOElement are ignored.
    /// </summary>
    private void IOElementMouseEnterHandler(object? sender, EventArgs e)
    {
        if (sender is not IOElement element) return;
        OnIOElementMouseEnter(this, element);
    }

    private void IOElementMouseLeaveHandler(object? sender, EventArgs e)
    {
        if (sender is not IOElement element) return;
        OnIOElementMouseLeave(this, element);
    }

    /// <summary>
    /// Adds one Auto-height row per element, putting element i in row i, so the rows follow list
    /// order; an empty list gives an empty grid.
    /// </summary>
    private Grid CreateIOContainer(List<IOElement> items)
    {
        Grid grid = new();

        int itemCount = items.Count;

        if (itemCount > 0)
        {
            for (int i = 0; i < itemCount; i++)
            {
                IOElement item = items[i];

                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1.0, GridUnitType.Auto) });

                Grid.SetRow(item, i);

                try
                {
                    grid.Children.Add(item);
                }
                catch (Exception) { }
            }


        }

        return grid;
    }

    private void IOElementMouseDownHandler(object sender, PointerEventArgs e)
    {
        if (sender is not IOElement sourceIO) return;
    }

    /// <summary>
    /// Appends the given number of Auto-height rows; zero adds none.
    /// </summary>
    private static void AddGridRows(Grid grid, int rows) => Enumerable.Range(0, rows)
        .Select(_ => new RowDefinition { Height = new GridLength(1.0, GridUnitType.Auto) })
        .ToList()
        .ForEach(x => grid.RowDefinitions.Add(x));

    /// <summary>
    /// Rebuilds IONameGrid from scratch as two columns: input labels on the left aligned to the
    /// top, output labels on the right aligned to the bottom, both inner grids sized to
    /// GetRequiredIORows.
    /// </summary>
    private void UpdateIONames()
    {
        IONameGrid.Children.Clear();
        IONameGrid.ColumnDefinitions.Clear();
        IONameGrid.RowDefinitions.Clear();
        IONameGrid.ColumnDefinitions.Add(new ColumnDefinition());
        IONameGrid.ColumnDefinitions.Add(new ColumnDefinition());

        // Despite its name, this holds the row count from GetRequiredIORows, not the number of
        // inputs.
        int inputCount = GetRequiredIORows();
        int outputCount = _CurrentOutputs.Count;

        // Output labels start here so they fill the bottom rows: 4 visible inputs and 2 outputs
        // give 4 rows with outputs in rows 2 and 3; 1 input and 1 output give 3 rows with the
        // output in row 2.
        int outputIndex = inputCount - outputCount;

        Grid inputGrid = new() { VerticalAlignment = VerticalAlignment.Top };
        Grid.SetColumn(inputGrid, 0);
        AddGridRows(inputGrid, inputCount);

        Grid outputGrid = new() { VerticalAlignment = VerticalAlignment.Bottom };
        Grid.SetColumn(outputGrid, 1);
        AddGridRows(outputGrid, inputCount);

        IONameGrid.Children.Add(inputGrid);
        IONameGrid.Children.Add(outputGrid);

        TextBlock label = null;

        int row = 0;
        // The row index advances only for shown inputs, so visible labels fill consecutive rows
        // with no gaps.
        foreach (IIOElement input in _CurrentInputs)
        {
            if (input.IsHidden)
                continue;

            label = new TextBlock()
            {
                Text = input.GetDisplayName(),
                HorizontalAlignment = HorizontalAlignment.Left,
                VerticalAlignment = VerticalAlignment.Center,
                Margin = new Thickness(5, 0, 5, 0),
                Visibility = input.IsHidden ? Visibility.Collapsed : Visibility.Visible,
                ClipToBounds = true
            };

            Grid.SetColumn(label, 0);
            Grid.SetRow(label, row);

            inputGrid.Children.Add(label);

            row++;
        }

        // Outputs are not filtered by IsHidden; a hidden output keeps its row with a collapsed
        // label.
        for (int i = 0; i < outputCount; i++)
        {
            IIOElement output = _CurrentOutputs[i];

            label = new TextBlock()
            {
                Text = output.GetDisplayName(),
                HorizontalAlignment = HorizontalAlignment.Right,
                VerticalAlignment = VerticalAlignment.Center,
                Margin = new Thickness(5, 0, 5, 0),
                Visibility = output.IsHidden ? Visibility.Collapsed : Visibility.Visible,
                ClipToBounds = true
            };

            Grid.SetColumn(label, 1);
            Grid.SetRow(label, outputIndex + i);

            outputGrid.Children.Add(label);
        }

        // Makes WPF measure and arrange the grid now instead of on the next layout pass.
        IONameGrid.UpdateLayout();

    }

    /// <summary>
    /// Returns the larger of the visible input count and the output count, but at least 3: one
    /// visible input and two outputs give 3, five inputs give 5.
    /// </summary>
    private int GetRequiredIORows()
    {
        int inputs = _CurrentInputs.Count(x => !x.IsHidden);
        int outputs = _CurrentOutputs.Count;

        int required = inputs > outputs ? inputs : outputs;
        if (required < 3) required = 3;

        return required;
    }

    /// <summary>
    /// The sender argument is not passed on; the event always reports this item as sender.
    /// </summary>
    private void OnIOElementSelected(object? sender, IOElement draggingSource)
    {
        IOElementSelected?.Invoke(this, new IOElementEventArgs(draggingSource));
    }

    private void OnIOElementMouseEnter(object? sender, IOElement element)
    {
        IOElementMouseEnter?.Invoke(this, new IOElementEventArgs(element));
    }

    private void OnIOElementMouseLeave(object? sender, IOElement element)
    {
        IOElementMouseLeave?.Invoke(this, new IOElementEventArgs(element));
    }

    #region Interface methods
    public List<IIOElement> GetInputs()
    {
        return _CurrentInputs;
    }

    public List<IIOElement> GetOutputs()
    {
        return _CurrentOutputs;
    }

    /// <summary>
    /// Only detaches the three handlers from every element in both lists; the lists and the grids
    /// are left as they are.
    /// </summary>
    public void CleanUp()
    {
        var inputs = GetInputs();
        var outputs = GetOutputs();

        if (inputs != null)
        {
            foreach (IIOElement input in inputs)
            {
                input.IOElementMouseDown -= IOElementMouseDownHandler;
                input.IOElementMouseEnter -= IOElementMouseEnterHandler;
                input.IOElementMouseLeave -= IOElementMouseLeaveHandler;
            }
        }

        if (outputs != null)
        {
            foreach (IIOElement output in outputs)
            {
                output.IOElementMouseDown -= IOElementMouseDownHandler;
                output.IOElementMouseEnter -= IOElementMouseEnterHandler;
                output.IOElementMouseLeave -= IOElementMouseLeaveHandler;
            }
        }
    }
    #endregion

    /// <summary>
    /// Empty, whitespace or "*" matches everything. DisplayName is compared ignoring case, but IO
    /// names use the ordinal, case-sensitive string Contains, so "pump" matches a display name
    /// "Pump A" but not an IO named only "PumpIn".
    /// </summary>
    public override bool DoesFilterStringMatch(string filter)
    {
        if (string.IsNullOrWhiteSpace(filter)) return true;
        if (filter.Equals("*")) return true;

        if (DisplayName?.Contains(filter, StringComparison.InvariantCultureIgnoreCase) == true) return true;

        foreach (var input in GetInputs())
        {
            if (input.IOName?.Contains(filter) == true) return true;
        }

        foreach (var output in GetOutputs())
        {
            if (output.IOName?.Contains(filter) == true) return true;
        }

        return false;
    }

    #region View and Control required events
    /// <summary>
    /// Marking the middle click handled stops the routed event from bubbling to ancestor elements;
    /// other buttons pass through unchanged.
    /// </summary>
    private void MacroItem_MouseDown(object sender, MouseButtonEventArgs e)
    {
        // intercept the middle mouse click on the element
        if (e.ChangedButton == MouseButton.Middle)
            e.Handled = true;
    }
    #endregion
}
