using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Models;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Controls.Workspace;

/// <summary>
/// Represents a visual element that can be added to a macro inside the workspace.
/// </summary>
[DebuggerDisplay("Macro Item {GeneratedSName} (UsedMacroTemplate.sName)")]
public partial class MacroItem : MacroItemBase, IIOElementContainer, ICleanUp
{
  #region Observables

  /// <summary>
  /// Property to notify about the item itself.
  /// </summary>
  public override string ItemDescription => $"{nameof(MacroItem)} ({(string.IsNullOrWhiteSpace(Data?.MacroSName) ? "<no name>" : Data.MacroSName)}) based on {UsedMacroTemplate.sName}";

  /// <summary>
  /// The grid object that contains the header with the macro name.
  /// </summary>
  [ObservableProperty]
  private Grid? _Header;

  /// <summary>
  /// The grid object where the footer is attached.
  /// </summary>
  [ObservableProperty]
  private Grid? _Footer;

  /// <summary>
  /// Container that holds the input and output names inside the macro.
  /// </summary>
  [ObservableProperty]
  private Grid? _IOs;

  /// <summary>
  /// Container that holds the input element stack.
  /// </summary>
  [ObservableProperty]
  private Grid? _InputControl;

  /// <summary>
  /// Container that holds the output element stack.
  /// </summary>
  [ObservableProperty]
  private Grid? _OutputControl;

  /// <summary>
  /// Boolean that specifies if an issue occurred during the creation of IOElements.
  /// </summary>
  [ObservableProperty] 
  private bool _HasIssues;

  /// <summary>
  /// The text which details the issue of <see cref="IOElement"/>s in <see cref="HasIssues"/> is <c>true</c>.
  /// </summary>
  [ObservableProperty] 
  private string _IssueText = "";

  #endregion

  public MacroItem(
    clsMacroVorlage template,
    clsMacroTemplateMetaDataParser parser,
    IEditorMacroSNameGenerator sNameGenerator,
    ILogger logger,
    IMessenger messenger,
    string? macroSName = null,
    List<IOItemData>? cachedInputs = null,
    List<IOItemData>? cachedOutputs = null,
    bool isReadOnly = false)
    : base(template, parser, sNameGenerator, logger, messenger, macroSName, cachedInputs, cachedOutputs, isReadOnly)
  {
    MinWidth = 200;
    HorizontalAlignment = HorizontalAlignment.Left;
    VerticalAlignment = VerticalAlignment.Top;

    // The header and name grids do not exist until the template is applied, so the names are built
    // again in OnApplyTemplate; here IOs is still null and UpdateIONames returns early.
    UpdateVisuals(MetaData, cachedInputs, cachedOutputs);
  }

  public override void OnApplyTemplate()
  {
    base.OnApplyTemplate();

    RegisterContentGrid();
    RegisterMacroContextMenu();

    IOs = Template.FindName("PART_IONameGrid", this) as Grid;
    Header = Template.FindName("PART_Header", this) as Grid;
    Footer = Template.FindName("PART_Footer", this) as Grid;

    // All three thumbs are given the same drag handler, so the item can be dragged by its header,
    // its content or its footer; any part missing from the template is skipped.
    var headerThumb = Template.FindName("PART_HeaderThumb", this) as Thumb;
    if (headerThumb is not null)
      AddDefaultThumbEventHandler(headerThumb);

    var contentThumb = Template.FindName("PART_ContentThumb", this) as Thumb;
    if (contentThumb is not null)
      AddDefaultThumbEventHandler(contentThumb);

    var footerThumb = Template.FindName("PART_FooterThumb", this) as Thumb;
    if (footerThumb is not null)
      AddDefaultThumbEventHandler(footerThumb);

    var contextMenu = Template.FindName("PART_ContextMenu", this) as ContextMenu;
    // In read-only mode the context menu is hidden, so no editing actions are offered.
    if (contextMenu is not null && _IsReadOnly)
      contextMenu.Visibility = Visibility.Collapsed;

    // Cached values are passed on only while they are present, so rebuilding after the template is
    // applied keeps the values supplied at construction.
    var cachedInputs = (HasCachedInputs) ? CachedInputs : null;
    var cachedOutputs = (HasCachedOutputs) ? CachedOutputs : null;
    UpdateVisuals(MetaData, cachedInputs, cachedOutputs);
  }

  public override EditorWorkspaceItem? CreateNewInstance(bool fromPreviewLayer = true)
  {
    // Without a name generator no copy can be built, and callers receive null.
    if (SNameGenerator is null)
      return null;

    clsMacroVorlage template = UsedMacroTemplate;
    clsMacroTemplateMetaDataParser parser = Parser;
    bool isPasteOperation = !fromPreviewLayer;

    List<IOItemData> cachedInputs = ValidateCachedInputs(CachedInputs, isPasteOperation);
    List<IOItemData> cachedOutputs = ValidateCachedOutputs(CachedOutputs, isPasteOperation);

    // A pasted item gets new connector IDs so that it does not share IDs with the item it was
    // copied from; an item taken from the preview layer keeps the IDs.
    if (isPasteOperation)
    {
      GiveNewIDsForCachedIOs(cachedInputs);
      GiveNewIDsForCachedIOs(cachedOutputs);
    }

    // The macro name is left null so that the new item does not reuse this item's name.
    var newItem = new MacroItem(template, parser, SNameGenerator, _Logger, Messenger, null, cachedInputs, cachedOutputs, _IsReadOnly)
    {
      ControlMessenger = ControlMessenger
    };

    // Every copy points back to the first source, so a copy of a copy still refers to the original
    // item rather than to the copy in between.
    newItem.CopiedFrom = CopiedFrom ?? this;
    return newItem;
  }

  /// <summary>
  /// Cached values are reused only when there is one per current input; for a paste, a missing
  /// cache or a count mismatch, fresh data is built from the current inputs.
  /// </summary>
  private List<IOItemData> ValidateCachedInputs(List<IOItemData>? cachedInputs, bool createNewData) =>
    (cachedInputs is null || cachedInputs.Count != _CurrentInputs.Count || createNewData)
      ? _CurrentInputs.Select(x => new IOItemData(x)).ToList()
      : cachedInputs;

  /// <summary>
  /// Same rule as for inputs: the cache is reused only when its count matches the current outputs
  /// and this is not a paste.
  /// </summary>
  private List<IOItemData> ValidateCachedOutputs(List<IOItemData>? cachedOutputs, bool createNewData) =>
    (cachedOutputs is null || cachedOutputs.Count != _CurrentOutputs.Count || createNewData)
      ? _CurrentOutputs.Select(x => new IOItemData(x)).ToList()
      : cachedOutputs;

  private static void GiveNewIDsForCachedIOs(List<IOItemData>? ioItemDatas)
  {
    if (ioItemDatas is null)
      return;

    ioItemDatas.ForEach(x => x.ID = Guid.NewGuid().ToString());
  }

  public override void CopySettings(EditorWorkspaceItem itemToCopyFrom)
  {
    // Items of any other type are ignored.
    if (itemToCopyFrom is not MacroItem macroItem)
      return;

    CopySettings(macroItem);
  }

  /// <summary>
  /// Reorders the IOs within the control.
  /// </summary>
  [RelayCommand]
  public override void ReorderIOs()
  {
    // Sorting happens in place on the shared lists by Position, so the name grid built afterwards
    // uses the same order as the element stacks.
    OrderCollection(_CurrentInputs);
    OrderCollection(_CurrentOutputs);

    var inputs = _CurrentInputs.OfType<IOElement>().ToList();
    var outputs = _CurrentOutputs.OfType<IOElement>().ToList();

    // The old containers are cleared first, because an element can only have one visual parent and
    // has to be free before the new container takes it.
    InputControl?.Children.Clear();
    OutputControl?.Children.Clear();

    InputControl = CreateIOContainer(inputs);
    OutputControl = CreateIOContainer(outputs);
    
    UpdateIONames();
  }

  private static void OrderCollection(List<IIOElement> collection)
  {
    // The sorted copy is materialized before the Clear, because OrderBy runs lazily and would
    // otherwise read the list after it has been emptied.
    var tmp = collection.ToList().OrderBy(x => x.Position);
    collection.Clear();
    collection.AddRange(tmp);
  }

  /// <summary>
  /// Creates the inputs and outputs for the control.
  /// </summary>
  /// <param name="meta">The <see cref="clsMacroTemplateMetaData"/> from which the data should be taken from.</param>
  /// <param name="cachedInputs">Optional cached IO item values.</param>
  /// <param name="cachedOutputs">Optional cached IO item values.</param>
  private void CreateIOs(clsMacroTemplateMetaData meta, List<IOItemData>? cachedInputs = null, List<IOItemData>? cachedOutputs = null)
  {
    var inputs = meta.InputDKs;
    var createdInputs = CreateIOs(inputs, IOElementType.Input, cachedInputs);

    foreach (var item in createdInputs)
    {
      // Colors are updated before the elements are placed into the new container.
      item.UpdateCurrentBackgroundColor();
    }

    // The lists are emptied before refilling so that repeated calls, from the constructor and from
    // OnApplyTemplate, do not add the same elements twice.
    _CurrentInputs.Clear();
    _CurrentInputs.AddRange(createdInputs);

    InputControl = CreateIOContainer(createdInputs);

    var outputs = meta.OutputDKs;
    var createdOutputs = CreateIOs(outputs, IOElementType.Output, cachedOutputs);

    foreach (var item in createdOutputs)
    {
      item.UpdateCurrentBackgroundColor();
    }
    
    _CurrentOutputs.Clear();
    _CurrentOutputs.AddRange(createdOutputs);

    OutputControl = CreateIOContainer(createdOutputs);
  }

  /// <summary>
  /// Updates the visuals for the <see cref="MacroItem"/>.
  /// </summary>
  /// <param name="meta">The <see cref="clsMacroTemplateMetaData"/>.</param>
  /// <param name="cachedInputs">Optional cached IO item values.</param>
  /// <param name="cachedOutputs">Optional cached IO item values.</param>
  private void UpdateVisuals(clsMacroTemplateMetaData meta, List<IOItemData>? cachedInputs = null, List<IOItemData>? cachedOutputs = null)
  {
    CreateIOs(meta, cachedInputs, cachedOutputs);
    UpdateIONames();
  }

  /// <summary>
  /// Gets the sub-class instance for input elements.
  /// </summary>
  /// <returns>The new element instance.</returns>
  protected override IOElement CreateInput() => new InputElement(_IsReadOnly);

  /// <summary>
  /// Gets the sub-class instance for output elements.
  /// </summary>
  /// <returns>The new element instance.</returns>
  protected override IOElement CreateOutput() => new OutputElement(_IsReadOnly);

  /// <summary>
  /// Creates a <see cref="Grid"/> and fills it with the given <see cref="IOElement"/> to create the container which will be used here.
  /// </summary>
  /// <param name="items">The items to insert.</param>
  /// <returns>The container.</returns>
  private Grid CreateIOContainer(List<IOElement> items)
  {
    var container = new Grid();
    int numOfItems = items.Count;

    if (numOfItems > 0)
    {
      for (int i = 0; i < numOfItems; i++)
      {
        var item = items[i];
        
        // One auto-height row per element, so that row i always exists when element i is placed.
        container.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
        
        Grid.SetRow(item, i);

        // A failure to add one element is reported and recorded in HasIssues and IssueText, and
        // the remaining elements are still placed in their rows.
        try
        {
          container.Children.Add(item);
        }
        catch (Exception e)
        {
          SendActivity(e.Message, MessagePriority.Error);

          HasIssues = true;
          IssueText = "Some inputs could not be created. This issue can happen if the template uses the same trigger inputs twice.";
        }
      }
    }

    return container;
  }

  /// <summary>
  /// Adds the required amount of row definitions to the grid.
  /// </summary>
  /// <param name="grid">The grid.</param>
  /// <param name="rows">Amount of rows to add.</param>
  private static void AddGridRows(Grid grid, int rows) =>
    Enumerable.Range(0, rows)
      .Select(_ => new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) })
      .ToList()
      .ForEach(x => grid.RowDefinitions.Add(x));

  /// <summary>
  /// Updates the text visuals below the macro.
  /// </summary>
  private void UpdateIONames()
  {
    var ios = IOs;
    if (ios is null)
      return;

    // Every call rebuilds the name grid completely, so the names cannot fall out of step with the
    // current inputs and outputs.
    ios.Children.Clear();
    ios.ColumnDefinitions.Clear();
    ios.RowDefinitions.Clear();

    ios.ColumnDefinitions.Add(new ColumnDefinition());
    ios.ColumnDefinitions.Add(new ColumnDefinition());

    int numItems = GetRequiredIORows();
    int numOutputs = _CurrentOutputs.Count;
    // Number of empty rows above the first output name; never negative, because the required row
    // count is at least the output count.
    int spaceOffset = numItems - numOutputs;

    var inputGrid = new Grid { VerticalAlignment = VerticalAlignment.Top };
    Grid.SetColumn(inputGrid, 0);
    AddGridRows(inputGrid, numItems);

    var outputGrid = new Grid { VerticalAlignment = VerticalAlignment.Bottom };
    Grid.SetColumn(outputGrid, 1);
    AddGridRows(outputGrid, numItems);
      
    ios.Children.Add(inputGrid);
    ios.Children.Add(outputGrid);
      
    TextBlock textBlock = null!;
    int row = 0;
    foreach (IIOElement dk in _CurrentInputs)
    {
      // Hidden inputs are skipped so that visible names fill consecutive rows without gaps; the
      // Collapsed visibility below therefore never applies to an input.
      if (dk.IsHidden)
        continue;

      textBlock = new TextBlock
      {
        Text = dk.GetDisplayName(),
        HorizontalAlignment = HorizontalAlignment.Left,
        VerticalAlignment = VerticalAlignment.Center,
        Margin = new Thickness(5, 0, 5, 0),
        Visibility = (dk.IsHidden) ? Visibility.Collapsed : Visibility.Visible,
        ClipToBounds = true
      };

      Grid.SetColumn(textBlock, 0);
      Grid.SetRow(textBlock, row);
      inputGrid.Children.Add(textBlock);
      row++;
    }

    for (int i = 0; i < numOutputs; i++)
    {
      IIOElement dk = _CurrentOutputs[i];
      textBlock = new TextBlock
      {
        Text = dk.GetDisplayName(),
        HorizontalAlignment = HorizontalAlignment.Right,
        VerticalAlignment = VerticalAlignment.Center,
        Margin = new Thickness(5, 0, 5, 0),
        Visibility = dk.IsHidden ? Visibility.Collapsed : Visibility.Visible,
        ClipToBounds = true
      };

      Grid.SetColumn(textBlock, 1);
      // Outputs are bottom-aligned: with 2 outputs and 4 required rows, spaceOffset is 2, so they
      // fill rows 2 and 3 and line up with the lowest input names.
      Grid.SetRow(textBlock, (spaceOffset) + i);
      outputGrid.Children.Add(textBlock);
    }

    ios.UpdateLayout();
  }

  /// <summary>
  /// Gets the maximum between the input and output IO count.
  /// </summary>
  /// <returns>The maximum between the two counts.</returns>
  private int GetRequiredIORows()
  {
    // Hidden inputs get no name row, but every output does, even a hidden one, so outputs are
    // counted in full while hidden inputs are not.
    int inputCount = _CurrentInputs.Count(x => !x.IsHidden);
    int outputCount = _CurrentOutputs.Count;
    int numItems = (inputCount > outputCount) ? inputCount : outputCount;
    // At least three rows are always reserved, so an item with one input and no outputs still gets
    // three rows of height.
    if (numItems < 3)
      numItems = 3;

    return numItems;
  }

  /// <summary>
  /// Cleaning up only releases the connector elements.
  /// </summary>
  public void CleanUp() => CleanIOs();

  public override bool DoesFilterStringMatch(string filter) => DoesMacroFilterMatch(filter);
}
