/*
 * Holds state shared between copy or cut and a later paste: the copied workspace items, the
 * connections to restore between them, the point the selection was copied from, whether the
 * operation was a cut, and the workspace it was cut from. All of it sits on one instance that is
 * created on first use and returned by GetClipboardProvider, so every caller reads and writes the
 * same lists and flags.
 */
using System.Collections.Generic;
using System.Windows;
using PelroVan.WPF.MacroEditorV2.Controls;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;
using static PelroVan.WPF.MacroEditorV2.Controls.EditorWorkspace;

namespace PelroVan.WPF.MacroEditorV2.Models;
/// <summary>
/// This is a singleton class for sharing data between copy and paste operations
/// </summary>
public class ClipboardProvider
{
    private static ClipboardProvider _Instance;
    private bool _CutInsteadOfCopy;
    private Point _SelectionCopyLocation;
    /// <summary>
    /// Both lists are readonly and are only emptied by Clear, never replaced, so a reference taken
    /// earlier keeps pointing at the current contents.
    /// </summary>
    private readonly List<EditorWorkspaceItem> _ClipboardCollection = new();
    private readonly List<ConnectionToRestore> _ClipboardConnections = new();
    private EditorWorkspace _ClipboardCutWorkspace;

    /// <summary>
    /// The private constructor makes GetClipboardProvider the only way to obtain an instance.
    /// </summary>
    private ClipboardProvider()
    {

    }

    public static ClipboardProvider GetClipboardProvider()
    {
        // Created on the first call and reused on every later call.
        _Instance ??= new ClipboardProvider();
        return _Instance;
    }

    public bool IsCutInsteadOfCopy()
    {
        return _CutInsteadOfCopy;
    }
    public void SetCutInsteadOfCopy(bool newValue)
    {
        _CutInsteadOfCopy = newValue;
    }

    public Point GetCopyLocation()
    {
        return _SelectionCopyLocation;
    }

    public void SetCopyLocation(Point newValue)
    {
        _SelectionCopyLocation = newValue;
    }

    /// <summary>
    /// Returns the live list rather than a copy, so changes a caller makes to it are seen by every
    /// later user of the clipboard.
    /// </summary>
    public List<EditorWorkspaceItem> GetClipboardCollection()
    {
        return _ClipboardCollection;
    }

    public void RemoveFromClipboardCollection(EditorWorkspaceItem item)
    {
        _ClipboardCollection.Remove(item);
    }
    public void ClearClipboardCollection()
    {
        _ClipboardCollection.Clear();
    }

    public void AddToClipboardCollection(List<EditorWorkspaceItem> itemsToAdd)
    {
        _ClipboardCollection.AddRange(itemsToAdd);
    }

    public void AddToClipboardCollection(EditorWorkspaceItem itemToAdd)
    {
        _ClipboardCollection.Add(itemToAdd);
    }

    /// <summary>
    /// Also returns the live list, so it follows the same rule as the item collection.
    /// </summary>
    public List<ConnectionToRestore> GetClipboardConnections()
    {
        return _ClipboardConnections;
    }

    public void RemoveFromClipboardConnectsion(ConnectionToRestore item)
    {
        _ClipboardConnections.Remove(item);
    }
    public void ClearClipboardConnections()
    {
        _ClipboardConnections.Clear();
    }

    public void AddToClipboardConnections(List<ConnectionToRestore> itemsToAdd)
    {
        _ClipboardConnections.AddRange(itemsToAdd);
    }

    public void AddToClipboardConnections(ConnectionToRestore itemToAdd)
    {
        _ClipboardConnections.Add(itemToAdd);
    }

    /// <summary>
    /// The stored workspace stays set until it is overwritten, and it can be overwritten with null.
    /// </summary>
    public void SetClipboardCutWorkspace(EditorWorkspace workspace)
    {
        _ClipboardCutWorkspace = workspace;
    }

    public EditorWorkspace GetClipboardCutWorkspace()
    {
        return _ClipboardCutWorkspace;
    }

}
