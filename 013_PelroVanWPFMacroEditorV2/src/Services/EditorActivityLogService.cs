using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Data;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Messages;
using Trace = System.Diagnostics.Trace;

namespace PelroVan.WPF.MacroEditorV2.Services;

public class EditorActivityLogService : ObservableRecipient, IEditorActivityLogService, IRecipient<AddMessageToEditorActivityMessage>
{
    private readonly List<clsDateString> _Content = [];

    /// <summary>
    /// The max amount of items the collection can hold.
    /// By default, this is set to 1000
    /// </summary>
    public int ActivityLimit { get; set; } = 1000;

    /// <summary>
    /// The list collection view that contains the collection of activities
    /// </summary>
    public ICollectionView Activities { get; }

    public EditorActivityLogService(IMessenger messenger) : base(messenger)
    {
        // Activating the recipient registers it with the messenger so Receive gets
        // AddMessageToEditorActivityMessage.
        IsActive = true;
        // The view wraps the plain list, which raises no change notifications, so every change is
        // followed by an explicit Refresh.
        Activities = CollectionViewSource.GetDefaultView(_Content);
    }

    public void Receive(AddMessageToEditorActivityMessage message)
    {
        _Content.Add(message.Content);
        CheckLimit();
        Activities.Refresh();
    }

    /// <summary>
    /// Adds a new message to the collection and refreshes the collection view. 
    /// If <see cref="ActivityLimit"/> is reached, <br/>
    /// the oldest entry will be removed.
    /// </summary>
    /// <param name="message">The message to add</param>
    /// <param name="priority">The priority (sets the color also)</param>
    public void AddActivity(string message, MessagePriority priority = MessagePriority.Default, DateTime? timestamp = null)
    {
        _Content.Add(message, timestamp, priority);
        CheckLimit();
        Activities.Refresh();
    }

    private void CheckLimit()
    {
        // Example: with 1001 entries and a limit of 1000, overLimit is 1 and the single oldest
        // entry is dropped.
        var overLimit = _Content.Count - ActivityLimit;
        if (overLimit < 0)
            return;

        // Removes from the front so the newest entries survive; the list is in insertion order.
        for (var i = 0; i < overLimit; i++)
            _Content.RemoveAt(0);
    }

    /// <summary>
    /// Clears the collection entirely.
    /// </summary>
    public void ClearActivities()
    {
        _Content.Clear();
        // Releases the backing array of a log that may have held up to ActivityLimit entries.
        _Content.TrimExcess();
        Activities.Refresh();
    }
}
