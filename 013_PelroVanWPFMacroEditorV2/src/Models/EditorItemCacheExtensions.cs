/*
 * Extension methods that keep an EditorItemCache, a set of ID-keyed stores of plain data records,
 * in step with the WPF workspace controls of the macro editor. The Add methods copy a control's
 * state into a new record, register its IO records first, attach the record back to the control
 * through item.Data, and raise OnPropertyChanged and OnContentUpdated. The Update methods find the
 * record by the control's ID through a GetData overload, which throws when it is missing, and
 * write the new value to the record and, in most cases, to the control. The Remove methods drop
 * records together with their IOs and connections. The Generate methods work the other way,
 * rebuilding controls and IOConnection objects from stored records; connections need a dictionary
 * of already built containers keyed by item ID, so items must be generated first.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using CommunityToolkit.Mvvm.Messaging;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.MacroEditor.Utility;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using SiMon_Common.Models;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Controls.IO;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Utility;

namespace PelroVan.WPF.MacroEditorV2.Models;
/// <summary>
/// Holds no state of its own; every method reads or writes the stores on the EditorItemCache passed
/// as the receiver.
/// </summary>
public static class EditorItemCacheExtensions
{
    /// <summary>
    /// Sends a control to the Add method for its concrete type and places it at currentPosition.
    /// Any other item type falls through the switch and is ignored without an error.
    /// </summary>
    public static void AddWorkspaceItem(this EditorItemCache itemCache, EditorWorkspaceItem item, Point currentPosition)
    {
        switch (item)
        {
            case MacroItem macroItem:
                itemCache.AddMacro(macroItem, currentPosition);
                break;
            case CustomVisuMacroItem customVisuMacroItem:
                itemCache.AddCustomMacro(customVisuMacroItem, currentPosition);
                break;
            case DataKonfigItem dataKonfigItem:
                itemCache.AddDataKonfig(dataKonfigItem, currentPosition);
                break;
            case TextAnnotationItem textAnnotationItem:
                itemCache.AddTextItem(textAnnotationItem, currentPosition);
                break;
        }
    }

    /// <summary>
    /// Registers the macro's input and output IOs in IOData before the macro record is built,
    /// because the record holds the returned IO record lists. A duplicate macro ID makes
    /// MacroData.Add throw, but by then the IOs have already been checked by AddIO, which throws
    /// first when an IO ID is already present.
    /// </summary>
    public static (MacroItemData macroData, List<IOItemData> inputData, List<IOItemData> outputData) AddMacro(this EditorItemCache itemCache, MacroItem item, Point currentPosition)
    {
        // The throw expression turns a null ID into an ArgumentException, so id is never null
        // below despite its nullable type.
        string? id = item.ID ?? throw new ArgumentException("ID was null");
        List<IIOElement> inputs = item.GetInputs();
        List<IIOElement> outputs = item.GetOutputs();

        List<IOItemData> inputDatas = AddIOs(itemCache, inputs);
        List<IOItemData> outputDatas = AddIOs(itemCache, outputs);

        // The template sName is stored so GetMacroInstances can later find every placed macro
        // built from the same template.
        string? macroTemplateSName = item.UsedMacroTemplate.sName;
        string generatedSName = item.GeneratedSName;
        string displayName = item.DisplayName;
        MacroItemBase? copiedFt = item.CopiedFrom;
        MacroItemData data = new(id, macroTemplateSName, generatedSName, displayName, inputDatas, outputDatas, currentPosition.ToPoint2D(), copiedFt);
        // Control and cache now refer to the same record object, so changes made through either
        // one are visible to both.
        item.Data = data;
        itemCache.MacroData.Add(id, data);
        itemCache.OnPropertyChanged(nameof(itemCache.MacroData));
        itemCache.OnContentUpdated();
        return (data, inputDatas, outputDatas);
    }

    /// <summary>
    /// Works the same way as AddMacro, and the record goes into the same MacroData store, so custom
    /// visualisation macros and ordinary macros share one ID space.
    /// </summary>
    public static (MacroItemData macroData, List<IOItemData> inputData, List<IOItemData> outputData) AddCustomMacro(
        this EditorItemCache itemCache,
        CustomVisuMacroItem item,
        Point currentPosition
     )
    {

        string? id = item.ID ?? throw new ArgumentException("ID was null");
        List<IIOElement> inputs = item.GetInputs();
        List<IIOElement> outputs = item.GetOutputs();

        List<IOItemData> inputData = AddIOs(itemCache, inputs);
        List<IOItemData> outputData = AddIOs(itemCache, outputs);

        string? macroTemplateSName = item.UsedMacroTemplate.sName;
        string generatedSName = item.GeneratedSName;
        string displayName = item.DisplayName;
        MacroItemBase? copiedFt = item.CopiedFrom;
        MacroItemData data = new(id, macroTemplateSName, generatedSName, displayName, inputData, outputData, currentPosition.ToPoint2D(), copiedFt);
        item.Data = data;
        itemCache.MacroData.Add(id, data);
        itemCache.OnPropertyChanged(nameof(itemCache.MacroData));
        itemCache.OnContentUpdated();
        return (data, inputData, outputData);
    }

    /// <summary>
    /// Stores the clsDataKonfig instance itself in the record. GenerateDataKonfigItems later
    /// rebuilds this item only if exactly one input and one output IO record carry its ID as
    /// ParentID.
    /// </summary>
    public static (DataKonfigItemData dataKonfigData, List<IOItemData> inputData, List<IOItemData> outputData) AddDataKonfig(
        this EditorItemCache itemCache,
        DataKonfigItem item,
        Point currentPosition)
    {
        string? id = item.ID ?? throw new ArgumentException("ID was null");
        clsDataKonfig dataKonfig = item.UsedDataKonfig;
        List<IIOElement> inputs = item.GetInputs();
        List<IIOElement> outputs = item.GetOutputs();

        List<IOItemData> inputData = itemCache.AddIOs(inputs);
        List<IOItemData> outputData = itemCache.AddIOs(outputs);

        DataKonfigItemData data = new(id, dataKonfig, currentPosition.ToPoint2D(), inputData, outputData);
        item.Data = data;
        itemCache.DataKonfigData.Add(id, data);
        itemCache.OnPropertyChanged(nameof(itemCache.DataKonfigData));
        itemCache.OnContentUpdated();
        return (data, inputData, outputData);
    }

    /// <summary>
    /// Annotations have no IOs, so only AnnotationData changes. Missing values fall back to empty
    /// text, black text and the light grey background defined on TextAnnotationItem.
    /// </summary>
    public static AnnotationItemData AddTextItem(this EditorItemCache itemCache, TextAnnotationItem item,
        Point currentPosition)
    {
        string? id = item.ID ?? throw new ArgumentException("ID was null");
        double height = item.ContainerHeight;
        double width = item.ContainerWidth;
        string text = item.ContainerText ?? "";
        Color foregroundColor = item.IdleTextForegroundBrush?.Color ?? Colors.Black;
        Color backgroundColor = item.IdleTextBackgroundBrush?.Color ?? TextAnnotationItem._LightGreyColor;
        System.Windows.FontWeight fontWeight = item.AnnotationFontWeight;
        double fontHeight = item.AnnotationFontSize;

        // Colours are stored as strings from Color.ToString, which WPF writes as #AARRGGBB, so
        // Colors.Black becomes "#FF000000"; GenerateAnnotationItems turns them back into colours
        // through FromHex.
        AnnotationItemData data = new(id, text, currentPosition.ToPoint2D(), height, width) { ForegroundColor = foregroundColor.ToString(), BackgroundColor = backgroundColor.ToString(), FontWeight = fontWeight.ToCommon(), FontSize = fontHeight };
        item.Data = data;
        itemCache.AnnotationData.Add(id, data);
        itemCache.OnPropertyChanged(nameof(itemCache.AnnotationData));
        itemCache.OnContentUpdated();
        return data;
    }

    /// <summary>
    /// Stores only the connection ID and the two endpoint IO IDs. Both IOs must already be in
    /// IOData, so the items owning them have to be added before the connection. Routing data is not
    /// created here; AddOrUpdateExtendedConnectionData or GenerateIOConnections adds it.
    /// </summary>
    public static ConnectionItemData AddConnection(this EditorItemCache itemCache, IOConnection item)
    {
        IOElement input = item.Input;
        IOElement output = item.Output;
        string? id = item.ID;
        string? inputID = input.ID;
        string? outputID = output.ID;

        // The null checks come before the key lookups so that a missing ID gives a clear message
        // rather than a failure inside the lookup.
        if (id == null) throw new ArgumentException("ID was null");
        if (inputID == null) throw new ArgumentException("ID was null (for input)");
        if (outputID == null) throw new ArgumentException("ID was null (for output)");

        if (!itemCache.IOData.ContainsKey(inputID))
            throw new KeyNotFoundException(
                $"Cannot add connection item, because IO item with key {input.ID} was not found");

        if (!itemCache.IOData.ContainsKey(outputID))
            throw new KeyNotFoundException(
                $"Cannot add connection item, because IO item with key {output.ID} was not found");

        ConnectionItemData data = new(id, inputID, outputID);
        itemCache.ConnectionData.Add(id, data);
        itemCache.OnPropertyChanged(nameof(itemCache.ConnectionData));
        itemCache.OnContentUpdated();
        return data;
    }

    /// <summary>
    /// Creates the routing record on first use and reuses it afterwards. Segment points are
    /// replaced as a whole, not merged: a record with 3 points updated from properties holding 2
    /// points ends with exactly those 2.
    /// </summary>
    public static ExtendedConnectionItemData AddOrUpdateExtendedConnectionData(this EditorItemCache itemCache,
        IOConnection item, ExtendedEditorPathProperties properties)
    {
        var connectionID = item.ID ?? throw new ArgumentException("ID was null");
        // When this returns true, NotNullWhen lets data be used below without a null check; the
        // false branch assigns a new record before it is used.
        if (!itemCache.TryGetExtendedData(item, out ExtendedConnectionItemData? data))
        {
            data = new ExtendedConnectionItemData(connectionID);
            itemCache.ExtendedConnectionData.Add(connectionID, data);
                
        }
        // The old points are cleared first; without this the new path would be appended to the old
        // one.
        data.Points.Clear();
        data.Points.AddRange(properties.SegmentPoints.Select(x => x.ToPoint2D()));
        data.UsesSmartLines = properties.UsesSmartLines;
        itemCache.OnPropertyChanged(nameof(itemCache.ExtendedConnectionData));
        itemCache.OnContentUpdated();
        return data;
    }

    /// <summary>
    /// Uses Add rather than an update, so the ID must not yet have a routing record;
    /// GenerateIOConnections calls this only after TryGetExtendedData found none.
    /// </summary>
    private static void AddExtendedConnectionData(this EditorItemCache itemCache, IOConnection item, ExtendedConnectionItemData dataItem)
    {
        var connectionID = item.ID ?? throw new ArgumentException("ID was null");
        itemCache.ExtendedConnectionData.Add(connectionID, dataItem);
        itemCache.OnPropertyChanged(nameof(itemCache.ExtendedConnectionData));
        itemCache.OnContentUpdated();
    }

    /// <summary>
    /// Returns the new IO records in the same order as the given elements. Any exception from AddIO
    /// stops the loop.
    /// </summary>
    private static List<IOItemData> AddIOs(this EditorItemCache itemCache, IEnumerable<IIOElement> ios)
    {
        List<IOItemData> resultList = new();
        foreach (IIOElement io in ios)
        {
            IOItemData? ioData = itemCache.AddIO(io);
            if (ioData == null) continue;
            resultList.Add(ioData);
        }

        return resultList;
    }

    /// <summary>
    /// Adds one IO record, which needs a non-null ID not yet in IOData, a parent container and an
    /// IO name, or else it throws. It raises only OnPropertyChanged; OnContentUpdated is left to
    /// the calling Add method.
    /// </summary>
    private static IOItemData? AddIO(this EditorItemCache itemCache, IIOElement io)
    {
        // A null ID and an already used ID both reach the same else branch, so both report that
        // the key already exists.
        if (io.ID != null && !itemCache.IOData.ContainsKey(io.ID))
        {
            IIOElementContainer? parent = io.GetParent();
            string ioName = io.IOName;

            if (parent == null) throw new ArgumentException("parent was null");
            if (ioName == null) throw new ArgumentException("ioName was null");

            IOItemData data = new(io);
            itemCache.IOData.Add(io.ID, data);
            itemCache.OnPropertyChanged(nameof(itemCache.IOData));
            return data;
        }
        else throw new ArgumentException("Key for IO already exists in dictionary");
    }

    /// <summary>
    /// Compares template names with string.Equals, which is ordinal and case-sensitive: "Pump" does
    /// not match "pump", and a template with a null sName matches every record whose stored
    /// template name is also null.
    /// </summary>
    public static List<MacroItemData> GetMacroInstances(this EditorItemCache itemCache, clsMacroVorlage template)
    {
        string? templateSName = template.sName;
        List<MacroItemData> matching = itemCache.MacroData.Select(x => x.Value).Where(x => string.Equals(x.MacroTemplateSName, templateSName)).ToList();
        return matching;
    }

    /// <summary>
    /// Looks only in MacroData, which also holds custom visualisation macros.
    /// </summary>
    internal static bool TryGetMacroItem(this EditorItemCache itemCache, string itemID, out MacroItemData? macroItem)
    {
        return itemCache.MacroData.TryGetValue(itemID, out macroItem);
    }

    internal static bool TryGetDataKonfigItem(this EditorItemCache itemCache, string itemID,
        out DataKonfigItemData? dkItem)
    {
        return itemCache.DataKonfigData.TryGetValue(itemID, out dkItem);
    }

    /// <summary>
    /// Searches MacroData first and then DataKonfigData; annotations and connections are never
    /// returned. If the same ID were in both stores, the macro record would win.
    /// </summary>
    internal static bool TryGetDataItem(this EditorItemCache itemCache, string itemID,
        out DataItemBase? dataItem)
    {
        if (TryGetMacroItem(itemCache, itemID, out var macroItem) && macroItem != null)
        {
            dataItem = macroItem;
            return true;
        }

        if (TryGetDataKonfigItem(itemCache, itemID, out var dkItem) && dkItem != null)
        {
            dataItem = dkItem;
            return true;
        }

        dataItem = null;
        return false;
    }

    /// <summary>
    /// A null ID returns false without touching IOData; a found entry whose value is null also
    /// counts as not found.
    /// </summary>
    internal static bool TryGetIOForIOID(this EditorItemCache itemCache, string? ioID,
        out IOItemData? io)
    {
        io = null;
        if (ioID == null) return false;
        return itemCache.IOData.TryGetValue(ioID, out io) && io != null;
    }

    /// <summary>
    /// Resolves the owning macro or data configuration record through the IO's ParentID. A blank
    /// ParentID or an ID found in neither store returns false with a trace message instead of
    /// throwing.
    /// </summary>
    internal static bool TryGetParentForIO(this EditorItemCache itemCache, IOItemData io,
        out DataItemBase? parentItem)
    {
        parentItem = null;
        string parentID = io.ParentID;
        if (string.IsNullOrWhiteSpace(parentID))
        {
            System.Diagnostics.Trace.TraceInformation($"ParentID for io {io} was invalid");
            return false;
        }

        if (!TryGetDataItem(itemCache, parentID, out DataItemBase? data) || data == null)
        {
            System.Diagnostics.Trace.TraceInformation($"Could not find parent with id {parentID}");
            return false;
        }

        parentItem = data;
        return true;
    }

    /// <summary>
    /// Combines the IO lookup with TryGetParentForIO; each failure step writes its own trace
    /// message and returns false.
    /// </summary>
    internal static bool TryGetParentForIOID(this EditorItemCache itemCache, string? ioID,
        out DataItemBase? parentItem)
    {
        parentItem = null;
        if (ioID == null) return false;
        if (!itemCache.IOData.TryGetValue(ioID, out IOItemData? ioData) || ioData == null)
        {
            System.Diagnostics.Trace.TraceInformation($"Could not find io for id {ioID}");
            return false;
        }

        return itemCache.TryGetParentForIO(ioData, out parentItem);
    }

    /// <summary>
    /// A null item gives an empty list. IDs with no record in IOData are skipped without notice, so
    /// the result can be shorter than the item's ID list.
    /// </summary>
    internal static List<IOItemData> GetInputIOs(this EditorItemCache itemCache, DataItemBase dataItem)
    {
        if (dataItem == null) return new();
        var ioIDs = dataItem.GetInputIDs().ToList();
        return itemCache.ResolveIOIDs(ioIDs);
    }

    internal static List<IOItemData> GetOutputIOs(this EditorItemCache itemCache, DataItemBase dataItem)
    {
        if (dataItem == null) return new();
        var ioIDs = dataItem.GetOutputIDs().ToList();
        return itemCache.ResolveIOIDs(ioIDs);
    }

    /// <summary>
    /// Keeps the order of ioIDs and leaves out IDs that do not resolve to a non-null record.
    /// </summary>
    private static List<IOItemData> ResolveIOIDs(this EditorItemCache itemCache, List<string?> ioIDs)
    {
        List<IOItemData> resultList = new();
        foreach (string? ioID in ioIDs)
        {
            if (itemCache.IOData.TryGetValue(ioID!, out IOItemData? ioData) && ioData != null)
            {
                resultList.Add(ioData);
            }
        }
        return resultList;
    }

    /// <summary>
    /// Each case calls the private overload for its concrete type; because that overload is more
    /// specific than EditorItemBase, the call does not recurse into this method. Annotations and
    /// other item types are ignored.
    /// </summary>
    public static void UpdateDisplayName(this EditorItemCache itemCache, EditorItemBase item, string newName)
    {
        switch (item)
        {
            case MacroItem macroItem:
                itemCache.UpdateDisplayName(macroItem, newName);
                break;
            case CustomVisuMacroItem customVisuMacroItem:
                itemCache.UpdateDisplayName(customVisuMacroItem, newName);
                break;
            case DataKonfigItem dataKonfigItem:
                itemCache.UpdateDisplayName(dataKonfigItem, newName);
                break;
        }
    }

    /// <summary>
    /// GetData runs first so an item with no record throws before the control's name is changed,
    /// leaving control and record unchanged.
    /// </summary>
    private static void UpdateDisplayName(this EditorItemCache itemCache, MacroItem item, string newName)
    {
        MacroItemData data = itemCache.GetData(item);
        item.DisplayName = newName;
        data.DisplayName = newName;
        itemCache.OnContentUpdated();
    }

    private static void UpdateDisplayName(this EditorItemCache itemCache, CustomVisuMacroItem item, string newName)
    {
        MacroItemData data = itemCache.GetData(item);
        item.DisplayName = newName;
        data.DisplayName = newName;
        itemCache.OnContentUpdated();
    }

    private static void UpdateDisplayName(this EditorItemCache itemCache, DataKonfigItem item, string newName)
    {
        DataKonfigItemData data = itemCache.GetData(item);
        item.DisplayName = newName;
        data.DisplayName = newName;
        itemCache.OnContentUpdated();
    }

    /// <summary>
    /// Dispatches by concrete type like UpdateDisplayName; unmatched item types are ignored.
    /// </summary>
    public static void UpdateItemPosition(this EditorItemCache itemCache, EditorWorkspaceItem item, Point position)
    {
        switch (item)
        {
            case MacroItem macroItem:
                itemCache.UpdatePosition(macroItem, position);
                break;
            case CustomVisuMacroItem customVisuMacroItem:
                itemCache.UpdatePosition(customVisuMacroItem, position);
                break;
            case DataKonfigItem dataKonfigItem:
                itemCache.UpdatePosition(dataKonfigItem, position);
                break;
            case TextAnnotationItem textAnnotationItem:
                itemCache.UpdatePosition(textAnnotationItem, position);
                break;
        }
    }

    /// <summary>
    /// Only the stored coordinates change; the control itself is not moved here.
    /// </summary>
    private static void UpdatePosition(this EditorItemCache itemCache, MacroItem item, Point position)
    {
        MacroItemData data = itemCache.GetData(item);
        data.Coordinates = position.ToPoint2D();
        itemCache.OnContentUpdated();
    }

    private static void UpdatePosition(this EditorItemCache itemCache, CustomVisuMacroItem item, Point position)
    {
        MacroItemData data = itemCache.GetData(item);
        data.Coordinates = position.ToPoint2D();
        itemCache.OnContentUpdated();
    }

    private static void UpdatePosition(this EditorItemCache itemCache, DataKonfigItem item, Point position)
    {
        DataKonfigItemData data = itemCache.GetData(item);
        data.Coordinates = position.ToPoint2D();
        itemCache.OnContentUpdated();
    }

    private static void UpdatePosition(this EditorItemCache itemCache, TextAnnotationItem item, Point position)
    {
        AnnotationItemData data = itemCache.GetData(item);
        data.Coordinates = position.ToPoint2D();
        itemCache.OnContentUpdated();
    }

    /// <summary>
    /// Looks up the IO record first so an unknown IO throws before the control is changed, then
    /// writes the new value to both.
    /// </summary>
    public static void UpdateInputMetaValueType(this EditorItemCache itemCache, IOElement item, MetaValueInputType newValue)
    {
        IOItemData data = itemCache.GetData(item);
        item.MetaValueInputType = newValue;
        data.MetaValueInputType = newValue;
        itemCache.OnContentUpdated();
    }

    /// <summary>
    /// A null fixed value is written to both the control and the record as it is.
    /// </summary>
    public static void UpdateInputFixValue(this EditorItemCache itemCache, IOElement item, string? newFixValue)
    {
        IOItemData data = itemCache.GetData(item);
        item.FixedValue = newFixValue;
        data.FixValue = newFixValue;
        itemCache.OnContentUpdated();
    }

    /// <summary>
    /// Writes the same integer position to the control and to its IO record.
    /// </summary>
    public static void UpdateIOPosition(this EditorItemCache itemCache, IOElement item, int newPosition)
    {
        IOItemData data = itemCache.GetData(item);
        item.Position = newPosition;
        data.Position = newPosition;
        itemCache.OnContentUpdated();
    }

    /// <summary>
    /// Only the record changes; the control's text is left as it is.
    /// </summary>
    public static void UpdateAnnotationText(this EditorItemCache itemCache, TextAnnotationItem item, string? newText)
    {
        AnnotationItemData data = itemCache.GetData(item);
        data.AnnotationString = newText;
        itemCache.OnContentUpdated();
    }

    /// <summary>
    /// The parameters come in height, width order, while the body assigns the width first; swapping
    /// the arguments at a call site would swap the stored dimensions.
    /// </summary>
    public static void UpdateAnnotationDimensions(this EditorItemCache itemCache, TextAnnotationItem item,
        double newHeight, double newWidth)
    {
        AnnotationItemData data = itemCache.GetData(item);
        data.WidthValue = newWidth;
        data.HeightValue = newHeight;
        itemCache.OnContentUpdated();
    }

    public static void UpdateAnnotationFontSize(this EditorItemCache itemCache, TextAnnotationItem item,
        double newFontSize)
    {
        AnnotationItemData data = itemCache.GetData(item);
        item.AnnotationFontSize = newFontSize;
        data.FontSize = newFontSize;
        itemCache.OnContentUpdated();
    }

    /// <summary>
    /// The control gets a new SolidColorBrush, and the record stores the colour as its #AARRGGBB
    /// string.
    /// </summary>
    public static void UpdateAnnotationForegroundColor(this EditorItemCache itemCache, TextAnnotationItem item,
        Color newColor)
    {
        AnnotationItemData data = itemCache.GetData(item);
        item.IdleTextForegroundBrush = new SolidColorBrush(newColor);
        data.ForegroundColor = newColor.ToString();
        itemCache.OnContentUpdated();
    }

    /// <summary>
    /// The WPF font weight goes onto the control as it is, and its converted form from ToCommon
    /// goes into the record.
    /// </summary>
    public static void UpdateAnnotationFontWeight(this EditorItemCache itemCache, TextAnnotationItem item,
        System.Windows.FontWeight weight)
    {
        AnnotationItemData data = itemCache.GetData(item);
        item.AnnotationFontWeight = weight;
        data.FontWeight = weight.ToCommon();
        itemCache.OnContentUpdated();
    }

    /// <summary>
    /// Mirrors UpdateAnnotationForegroundColor for the background brush and colour string.
    /// </summary>
    public static void UpdateAnnotationBackgroundColor(this EditorItemCache itemCache, TextAnnotationItem item,
        Color newColor)
    {
        AnnotationItemData data = itemCache.GetData(item);
        item.IdleTextBackgroundBrush = new SolidColorBrush(newColor);
        data.BackgroundColor = newColor.ToString();
        itemCache.OnContentUpdated();
    }

    /// <summary>
    /// Each GetData overload looks in the store for its item kind and throws ArgumentException when
    /// the ID is null or has no record, so the Update methods never work on a missing record.
    /// </summary>
    private static MacroItemData GetData(this EditorItemCache itemCache, MacroItem item)
    {
        string? itemID = item.ID;
        if (itemID == null) throw new ArgumentException("ID was null");
        if (!itemCache.MacroData.TryGetValue(itemID, out MacroItemData? itemData) || itemData == null)
            throw new ArgumentException($"Could not find data for MacroItem {itemID}");

        return itemData;
    }

    /// <summary>
    /// Custom visualisation macros are looked up in MacroData, the same store AddCustomMacro writes
    /// to.
    /// </summary>
    private static MacroItemData GetData(this EditorItemCache itemCache, CustomVisuMacroItem item)
    {
        string? itemID = item.ID;
        if (itemID == null) throw new ArgumentException("ID was null");
        if (!itemCache.MacroData.TryGetValue(itemID, out MacroItemData? itemData) || itemData == null)
            throw new ArgumentException($"Could not find data for CustomVisuMacroItem {itemID}");

        return itemData;
    }

    private static DataKonfigItemData GetData(this EditorItemCache itemCache, DataKonfigItem item)
    {
        string? itemID = item.ID;
        if (itemID == null) throw new ArgumentException("ID was null");
        if (!itemCache.DataKonfigData.TryGetValue(itemID, out DataKonfigItemData? itemData) || itemData == null)
            throw new ArgumentException($"Could not find data for DataKonfigItem {itemID}");

        return itemData;
    }

    /// <summary>
    /// IO records are found by the IOElement's own ID in IOData.
    /// </summary>
    private static IOItemData GetData(this EditorItemCache itemCache, IOElement item)
    {
        string? itemID = item.ID;
        if (itemID == null) throw new ArgumentException("ID was null");
        if (!itemCache.IOData.TryGetValue(itemID, out IOItemData? itemData) || itemData == null)
            throw new ArgumentException($"Could not find data for IOElement {itemID}");

        return itemData;
    }

    private static AnnotationItemData GetData(this EditorItemCache itemCache, TextAnnotationItem item)
    {
        string? itemID = item.ID;
        if (itemID == null) throw new ArgumentException("ID was null");
        if (!itemCache.AnnotationData.TryGetValue(itemID, out AnnotationItemData? itemData) || itemData == null)
            throw new ArgumentException($"Could not find data for AnnotationItemData {itemID}");

        return itemData;
    }

    /// <summary>
    /// Connection records are found by the IOConnection's ID in ConnectionData.
    /// </summary>
    private static ConnectionItemData GetData(this EditorItemCache itemCache, IOConnection item)
    {
        string? itemID = item.ID;
        if (itemID == null) throw new ArgumentException("ID was null");
        if (!itemCache.ConnectionData.TryGetValue(itemID, out ConnectionItemData? itemData) || itemData == null)
            throw new ArgumentException($"Could not find data for ConnectionItemData {itemID}");

        return itemData;
    }

    /// <summary>
    /// Passes the connection's ID, which may be null, to the string overload, which turns a null ID
    /// into false.
    /// </summary>
    private static bool TryGetExtendedData(this EditorItemCache itemCache, IOConnection item,
        [NotNullWhen(true)] out ExtendedConnectionItemData? data)
    {
        data = null;
        string? itemID = item.ID;

        return itemCache.TryGetExtendedData(itemID, out data);
    }

    /// <summary>
    /// Returns true only with a non-null record; a null ID, a missing key or a stored null all give
    /// false and leave data null.
    /// </summary>
    private static bool TryGetExtendedData(this EditorItemCache itemCache, string? connectionID,
        [NotNullWhen(true)] out ExtendedConnectionItemData? data)
    {
        data = null;
        if (connectionID == null) return false;
        if (!itemCache.ExtendedConnectionData.TryGetValue(connectionID, out ExtendedConnectionItemData? itemData) ||
            itemData == null) return false;
        data = itemData;
        return data != null;
    }

    /// <summary>
    /// Throws ArgumentException like the GetData overloads when the ID is null or has no routing
    /// record.
    /// </summary>
    private static ExtendedConnectionItemData GetExtendedData(this EditorItemCache itemCache, IOConnection item)
    {
        string? itemID = item.ID;
        if (itemID == null) throw new ArgumentException("ID was null");
        if (!itemCache.ExtendedConnectionData.TryGetValue(itemID, out ExtendedConnectionItemData? itemData) ||
            itemData == null)
            throw new ArgumentException($"Could not find data for ExtendedConnectionData {itemID}");

        return itemData;
    }

    /// <summary>
    /// Empties every store but raises neither OnPropertyChanged nor OnContentUpdated.
    /// </summary>
    public static void RemoveAllItems(this EditorItemCache itemCache)
    {
        itemCache.MacroData.Clear();
        itemCache.IOData.Clear();
        itemCache.ConnectionData.Clear();
        itemCache.ExtendedConnectionData.Clear();
        itemCache.DataKonfigData.Clear();
        itemCache.AnnotationData.Clear();
    }

    /// <summary>
    /// An item with no ID is left alone. The connections that use this item's IOs stay in
    /// ConnectionData; RemoveAllConnections is the method that removes them.
    /// </summary>
    public static void RemoveWorkspaceItem(this EditorItemCache itemCache, EditorWorkspaceItem item)
    {
        string? id = item.ID;
        if (id == null) return;
        if (item is IIOElementContainer ioContainer)
        {
            List<IIOElement> inputs = ioContainer.GetInputs();
            List<IIOElement> outputs = ioContainer.GetOutputs();
            // IDs from inputs and outputs are joined and nulls are dropped, so only real keys are
            // passed on to RemoveIO.
            List<string?> ioIDs = inputs.Select(x => x.ID).Concat(outputs.Select(x=>x.ID)).Where(x => x != null).ToList();
                
            if (ioIDs.Count > 0)
            {
                // The default notify flag raises OnContentUpdated once for every removed IO,
                // before the summary notifications below.
                itemCache.RemoveIO(ioIDs);
            }

            itemCache.OnPropertyChanged(nameof(itemCache.IOData));
            itemCache.OnContentUpdated();
        }

        // MissingMacroItem is cleared from MacroData together with the other macro kinds, although
        // AddWorkspaceItem has no case that adds it.
        if (item is PelroVan.WPF.MacroEditorV2.Controls.Workspace.DataKonfigItem)
        {
            itemCache.DataKonfigData.Remove(id);
            itemCache.OnPropertyChanged(nameof(itemCache.DataKonfigData));
            itemCache.OnContentUpdated();
        }
        else if (item is PelroVan.WPF.MacroEditorV2.Controls.Workspace.MacroItem
                 or PelroVan.WPF.MacroEditorV2.Controls.Workspace.MissingMacroItem
                 or PelroVan.WPF.MacroEditorV2.Controls.Workspace.CustomVisuMacroItem)
        {
            itemCache.MacroData.Remove(id);
            itemCache.OnPropertyChanged(nameof(itemCache.MacroData));
            itemCache.OnContentUpdated();
        }
        else if (item is PelroVan.WPF.MacroEditorV2.Controls.Workspace.TextAnnotationItem)
        {
            itemCache.AnnotationData.Remove(id);
            itemCache.OnPropertyChanged(nameof(itemCache.AnnotationData));
            itemCache.OnContentUpdated();
        }
    }

    /// <summary>
    /// Removes the connection and its routing record together, so no routing record is left without
    /// a connection. A null ID returns at once.
    /// </summary>
    public static void RemoveConnection(this EditorItemCache itemCache, IOConnection connection)
    {
        string? connectionID = connection.ID;
        if (connectionID == null) return;
        itemCache.ConnectionData.Remove(connectionID);
        itemCache.ExtendedConnectionData.Remove(connectionID);
        itemCache.OnPropertyChanged(nameof(itemCache.ConnectionData));
        itemCache.OnPropertyChanged(nameof(itemCache.ExtendedConnectionData));
        itemCache.OnContentUpdated();
    }

    /// <summary>
    /// Removes every connection that has any of the container's IOs at either end, then removes
    /// those IOs themselves. A connection whose InputID is this item's input "A" and whose OutputID
    /// is another item's "Z" is removed, while "Z" stays in IOData.
    /// </summary>
    public static void RemoveAllConnections(this EditorItemCache itemCache, IIOElementContainer ioContainer)
    {
        var inputs = ioContainer.GetInputs();
        var outputs = ioContainer.GetOutputs();
        HashSet<string?> ioIDs = inputs.Select(x => x.ID).Concat(outputs.Select(x => x.ID)).Where(x => x != null).ToHashSet();
        // Matching connections are collected into a list first, so the removal loop does not
        // change ConnectionData while it is still being enumerated.
        List<ConnectionItemData> toRemove = itemCache.ConnectionData.Select(x => x.Value).Where(x => ioIDs.Contains(x.InputID) || ioIDs.Contains(x.OutputID)).ToList();
        foreach(string? key in toRemove.Select(x => x.ID))
        {
            if(key == null) continue;
            itemCache.ConnectionData.Remove(key);
            itemCache.ExtendedConnectionData.Remove(key);
        }
        if (ioIDs.Count > 0)
        {
            // notify is false here so that removing many IOs gives a single OnContentUpdated at
            // the end instead of one per IO.
            itemCache.RemoveIO(ioIDs, false);
        }
        itemCache.OnPropertyChanged(nameof(itemCache.ConnectionData));
        itemCache.OnPropertyChanged(nameof(itemCache.ExtendedConnectionData));
        itemCache.OnPropertyChanged(nameof(itemCache.IOData));
        itemCache.OnContentUpdated();
    }

    /// <summary>
    /// A null sequence or null IDs are skipped. notify decides whether each single removal raises
    /// OnContentUpdated; OnPropertyChanged for IOData is left to the caller.
    /// </summary>
    private static void RemoveIO(this EditorItemCache itemCache, IEnumerable<string?>? ioIDs, bool notify = true)
    {
        if (ioIDs == null) return;
        foreach (string? id in ioIDs)
        {
            if (id == null) continue;
            itemCache.RemoveIO(id, notify);
        }
    }

    private static void RemoveIO(this EditorItemCache itemCache, string ioID, bool notify = true)
    {
        itemCache.IOData.Remove(ioID);
        if (notify) itemCache.OnContentUpdated();
    }

    /// <summary>
    /// GetData throws when the IO has no record, so an unknown IO fails instead of returning false.
    /// Inputs are matched against each connection's InputID and outputs against its OutputID; any
    /// other element type gives false.
    /// </summary>
    public static bool HasConnection(this EditorItemCache itemCache, IOElement item)
    {
        IOItemData data = itemCache.GetData(item);
        var ioID = item.ID;
        return item.IOElementType switch
        {
            IOElementType.Input => itemCache.ConnectionData.Any(x => x.Value.InputID == ioID),
            IOElementType.Output => itemCache.ConnectionData.Any(x => x.Value.OutputID == ioID),
            _ => false,
        };
    }

    /// <summary>
    /// Builds macro, data configuration and annotation controls in that order and returns them in
    /// that order, each with the position stored in its record; placing them on the workspace is
    /// left to the caller. Only the macro step is awaited.
    /// </summary>
    public static async Task<List<(EditorWorkspaceItem, Point)>> GenerateWorkspaceItems(
        this EditorItemCache itemCache,
        clsCacheBase cache,
        IWebsocket socket,
        IMessenger controlMessenger, 
        IEditorMacroSNameGenerator sNameGenerator,
        ILogger? logger = null,
        IProgress<clsDateString>? progress = null,
        bool isReadOnly = false
    )
    {
        Stopwatch watch = Stopwatch.StartNew();
        var macroItems = await itemCache.GenerateMacroItems(cache, socket, controlMessenger, sNameGenerator, logger, progress, isReadOnly);
        watch.TraceTime($"Generating macro items");
        var datakonfigItems = itemCache.GenerateDataKonfigItems(cache, controlMessenger, isReadOnly);
        watch.TraceTime("Generating dk items");
        List<(EditorWorkspaceItem, Point)> annotationItems = itemCache.GenerateAnnotationItems(controlMessenger, isReadOnly);
        watch.TraceTime($"Generating annotation items", false);
        List<(EditorWorkspaceItem, Point)> items = [.. macroItems, .. datakonfigItems, .. annotationItems];
        return items;
    }

    /// <summary>
    /// Rebuilds one IOConnection per connection record. connectableItems must map item IDs to the
    /// already built containers. Any record that cannot be resolved is logged, reported through
    /// progress and skipped instead of throwing, so the result can hold fewer connections than
    /// ConnectionData.
    /// </summary>
    public static List<IOConnection> GenerateIOConnections(this EditorItemCache itemCache,
        Dictionary<string,IIOElementContainer> connectableItems, ILogger? logger = null,
        IProgress<clsDateString>? progress = null)
    {
        List<IOConnection> createdConnections = new();
        foreach (var kvp in itemCache.ConnectionData)
        {
            string connectionID = kvp.Key;
            ConnectionItemData itemData = kvp.Value;
            bool foundExtendedData = itemCache.TryGetExtendedData(connectionID, out ExtendedConnectionItemData? extendedData);
            var inputID = itemData.InputID;
            var outputID = itemData.OutputID;
            // Find the respective ioData
            var ioItems = itemCache.FindIOsForItem(itemData);
            var inputParentID = ioItems.Find(x => x.ID == inputID && x.IOElementType == IOElementType.Input)?.ParentID;
            if (inputParentID == null)
            {
                logger?.LogError(new ArgumentException("Could not find input io parent"));
                progress?.Report(new clsDateString("IO has not set any parent element."));
                continue;
            }

            var outputParentID = ioItems.Find(x => x.ID == outputID && x.IOElementType == IOElementType.Output)?.ParentID;
            if (outputParentID == null)
            {
                logger?.LogError(new ArgumentException("Could not find output io parent"));
                progress?.Report(new clsDateString("IO has not set any parent element."));
                continue;
            }
            if (!connectableItems.TryGetValue(inputParentID, out IIOElementContainer? inputParent))
            {
                logger?.LogError(new ArgumentException($"Could not find input io parent container with ID {inputParentID}"));
                progress?.Report(new clsDateString("Could not find parent for io-element. This can happen if a macro template has been renamed/removed."));
                continue;
            }
            if (!connectableItems.TryGetValue(outputParentID, out IIOElementContainer? outputParent))
            {
                logger?.LogError(new ArgumentException($"Could not find output io parent container with ID {outputParentID}"));
                progress?.Report(new clsDateString("Could not find parent for io-element. This can happen if a macro template has been renamed/removed."));
                continue;
            }

            // The IO objects are taken from the rebuilt containers rather than from the records,
            // because the new connection has to link the live controls.
            IIOElement? input = inputParent.GetInputs().Find(x => x.ID == inputID);
            IIOElement? output = outputParent.GetOutputs().Find(x => x.ID == outputID);

            // IOConnection.CreateConnection takes concrete IOElement instances, so other
            // IIOElement implementations are skipped as missing.
            if (input is not IOElement inputIO || output is not IOElement outputIO)
            {
                logger?.LogError(new ArgumentException($"Could not find actual input/output elements for input id {inputID} and output id {outputID}"));
                progress?.Report(new clsDateString("Could not find input/output elements for connection."));
                continue;
            }

            var pathProperties = CreatePathPropertiesFromExtendedData(extendedData);
            var connectionResult = IOConnection.CreateConnection(inputIO, outputIO, pathProperties);
            // TryPickT0 succeeds only when the result holds its first case, the connection;
            // otherwise the error case is left unused and the record is skipped.
            if (!connectionResult.TryPickT0(out IOConnection? connection, out var err1))
            {
                logger?.LogError(new ArgumentException("Could not generate IOConnection item"));
                progress?.Report(new clsDateString("Could not generate IOConnection item"));
                continue;
            }

            // The rebuilt connection takes the stored ID, so later calls such as RemoveConnection
            // and AddOrUpdateExtendedConnectionData find the same records.
            connection.ID = itemData.ID;
            createdConnections.Add(connection);
            // A connection without routing data gets a default record with smart lines on. It is
            // stored through AddExtendedConnectionData, which changes ExtendedConnectionData, not
            // the ConnectionData being enumerated.
            if (foundExtendedData) continue;
            extendedData = CreateDefaultConnectionItemData(connectionID);
            itemCache.AddExtendedConnectionData(connection, extendedData);
        }

        return createdConnections;
    }

    /// <summary>
    /// With no record the path properties keep their constructor defaults and no segment points;
    /// only an existing record copies UsesSmartLines and its points, converted back to WPF points.
    /// </summary>
    private static ExtendedEditorPathProperties CreatePathPropertiesFromExtendedData(ExtendedConnectionItemData? extendedConnectionData)
    {
        ExtendedEditorPathProperties result = new(null);
        if (extendedConnectionData != null)
        {
            result.UsesSmartLines = extendedConnectionData.UsesSmartLines;
            result.SegmentPoints.AddRange(extendedConnectionData.Points.Select(x => x.ToPoint()));
        }
        return result;
    }

    /// <summary>
    /// Used only for connections that had no routing record; its point list starts empty.
    /// </summary>
    private static ExtendedConnectionItemData CreateDefaultConnectionItemData(string id)
    {
        return new ExtendedConnectionItemData(id)
        {
            UsesSmartLines = true,
        };
    }

    /// <summary>
    /// MacroItemGenerator does the actual work; its Items list is read only after CreateMacroItems
    /// has finished.
    /// </summary>
    private static async Task<List<(EditorWorkspaceItem, Point)>> GenerateMacroItems(
        this EditorItemCache itemCache,
        clsCacheBase cache,
        IWebsocket socket,
        IMessenger controlMessenger,
        IEditorMacroSNameGenerator macroSNameGenerator,
        ILogger? logger = null,
        IProgress<clsDateString>? progress = null,
        bool isReadOnly = false
     )
    {
        MacroItemGenerator generator = new(cache, socket, controlMessenger, macroSNameGenerator, logger, progress, isReadOnly);
        await generator.CreateMacroItems(itemCache);
        return generator.Items;
    }

    /// <summary>
    /// Unlike connection generation, this throws on a bad record: a name unknown to the cache, or a
    /// count other than exactly one input and one output. A record with a null name is skipped. For
    /// a record with no input IO the message reads "req: 1, real: 0".
    /// </summary>
    private static List<(EditorWorkspaceItem, Point)> GenerateDataKonfigItems(this EditorItemCache itemCache,
        clsCacheBase cache, IMessenger controlMessenger,
        bool isReadOnly = false

     )
    {
        List<(EditorWorkspaceItem, Point)> items = new();
        foreach (var kvp in itemCache.DataKonfigData)
        {
            string dataKonfigID = kvp.Key;
            DataKonfigItemData item = kvp.Value;
            string? dataKonfigSName = item.DataKonfigSName;
            if (dataKonfigSName == null) continue;
            // The boolean result is not needed, because the null check below covers both a missing
            // key and a stored null.
            cache.NewDKCacheDictionary.TryGetValue(dataKonfigSName, out clsDataKonfig? dataKonfig);
            if (dataKonfig == null)
                throw new ArgumentException(
                    $"Cannot create dk item with key {dataKonfigID}, because there is no dk called {dataKonfigSName}");
            // The record is given the current clsDataKonfig from the cache, replacing whatever
            // instance it held before.
            item.DataKonfig = dataKonfig;

            List<IOItemData> ios = itemCache.FindIOsForItem(item);
            List<IOItemData> inputs = ios.Where(x => x.IOElementType == IOElementType.Input).ToList();
            List<IOItemData> outputs = ios.Where(x => x.IOElementType == IOElementType.Output).ToList();
            
            if(!HasSingleItem(inputs) || !HasSingleItem(outputs)) throw new ArgumentException($"Cannot create dk item with key {dataKonfigID}, because the configuration does not have the correct amount of inputs (req: 1, real: {inputs.Count}) or outputs (req: 1, real: {outputs.Count})");

            var input = inputs[0];
            var output = outputs[0];
            // The single input and output records go to the constructor, and the stored ID is set
            // on the control so later Update and Remove calls find this record.
            DataKonfigItem dkContainer = new(item, controlMessenger, input, output, isReadOnly)
            {
                ID = dataKonfigID,
                ControlMessenger = controlMessenger,
            };
            items.Add((dkContainer, item.Coordinates.ToPoint()));
        }

        return items;
    }

    /// <summary>
    /// Each control gets the stored record as Data along with its text, size and font values; the
    /// colours are parsed back from the strings written by AddTextItem and the UpdateAnnotation
    /// colour methods.
    /// </summary>
    private static List<(EditorWorkspaceItem, Point)> GenerateAnnotationItems(
        this EditorItemCache itemCache, IMessenger controlMessenger, bool isReadOnly = false

     )
    {
        List<(EditorWorkspaceItem, Point)> items = new();
        foreach (var kvp in itemCache.AnnotationData)
        {
            string id = kvp.Key;
            AnnotationItemData item = kvp.Value;
            TextAnnotationItem itemContainer = new(isReadOnly)
            {
                ID = id,
                Data = item,
                ContainerText = item.AnnotationString ?? "",
                ContainerHeight = item.HeightValue,
                ContainerWidth = item.WidthValue,
                AnnotationFontSize = item.FontSize,
                AnnotationFontWeight = item.FontWeight.FromCommon(),
                IdleTextBackgroundBrush = new SolidColorBrush(FromHex(item.BackgroundColor)),
                IdleTextForegroundBrush = new SolidColorBrush(FromHex(item.ForegroundColor)),
                ControlMessenger = controlMessenger,
            };
            items.Add((itemContainer, item.Coordinates.ToPoint()));
        }

        return items;
    }

    /// <summary>
    /// Forwards to the FromHex extension on string so the object initializer above can call it like
    /// a local helper.
    /// </summary>
    private static Color FromHex(string? hex) => hex.FromHex();

    /// <summary>
    /// Macro and data configuration records collect the IOs whose ParentID equals the record's ID;
    /// connection records collect the IOs keyed by their two endpoint IDs. Any other record type
    /// gives an empty list.
    /// </summary>
    private static List<IOItemData> FindIOsForItem(this EditorItemCache itemCache, DataItemBase item)
    {
        List<IOItemData> ioIDs = new();
        IEnumerable<IOItemData>? linkedIO = null;
        switch (item)
        {
            case DataKonfigItemData:
            case MacroItemData:
                linkedIO = itemCache.IOData.Values.Where(x => x.ParentID == item.ID);
                ioIDs.AddRange(linkedIO);
                break;
            case ConnectionItemData connection:
                string inputID = connection.InputID;
                string outputID = connection.OutputID;
                linkedIO = itemCache.IOData
                    .Where(x => x.Key == inputID || x.Key == outputID)
                    .Select(x => x.Value);
                ioIDs.AddRange(linkedIO);
                break;
        }

        return ioIDs;
    }

    /// <summary>
    /// EditorCacheImportUpdater does all the work, using the given cache, logger and sName
    /// generator.
    /// </summary>
    public static void UpdateCacheForImport(this EditorItemCache itemCache, clsCacheBase cache, ILogger? logger, IEditorMacroSNameGenerator sNameGenerator)
    {
        EditorCacheImportUpdater updater = new(cache, itemCache, logger, sNameGenerator);
        updater.UpdateCacheForImport();
    }
    
    public static void UpdateCacheForCompatibility(this EditorItemCache itemCache, clsCacheBase cache)
    {
    }
    
    
    
    /// <summary>
    /// Used to require exactly one element: zero or two IO records both give false.
    /// </summary>
    internal static bool HasSingleItem(List<IOItemData> items) => items.Count == 1;
}
