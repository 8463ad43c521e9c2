/*
 * Edits the single XAML schema entry that holds global Avalonia resources, the one whose sName is
 * a fixed identifier. The two schema overrides let the base view model find that entry in the
 * cache, or build it with starter text when no entry exists. The constructor subscribes to
 * resource-update messages. Each message reloads the editor from _ResourceSchema.bXAML, first
 * backing up any unsaved edits. CleanUp removes that subscription, so it should be called when the
 * view model is discarded; until then the instance keeps receiving update messages.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using RenreNo.WPF.Business.Visual;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using System.Diagnostics;

namespace RenreNo.WPF.ViewModels;

public class AvaloniaResourcesViewModel : ResourcesViewModelBase, ICleanUp
{
    /// <summary>
    /// FindCachedResourceSchema matches this name and CreateResourceSchema assigns it, so a schema
    /// created here is found again on a later lookup.
    /// </summary>
    private const string _GlobalResourcesIdentifier = "_GlobalResources_Avalonia";
    /// <summary>
    /// Starter content for a newly created schema: an XAML comment followed by two CRLF line
    /// breaks.
    /// </summary>
    private const string _GlobalResourcesHelperText = "<!-- Add global resources specifically for avalonia schemas into this file -->\r\n\r\n";
    
    private bool _CanTestCode = false;
    
    public AvaloniaResourcesViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger) 
        : base(cache, messageService, logger)
    {
        RegisterViewModelMessageHandler();
    }
    
    private void RegisterViewModelMessageHandler()
    {
        _Messenger.Register<AvaloniaResourcesHaveBeenUpdatedMessage>(this,
            HandleAvaloniaResourcesHaveBeenUpdatedMessage);
    }

    private void UnregisterViewModelMessageHandler()
    {
        _Messenger.Unregister<AvaloniaResourcesHaveBeenUpdatedMessage>(this);
    }
    
    /// <summary>
    /// The backup must come before CurrentEditorText is overwritten, or pending edits would be
    /// lost. HasUnsavedCode is cleared afterwards because the editor then matches the stored
    /// schema.
    /// </summary>
    private void HandleAvaloniaResourcesHaveBeenUpdatedMessage(object recipient, AvaloniaResourcesHaveBeenUpdatedMessage message)
    {
        Trace.TraceInformation("Updating global avalonia resource code.");
        if (HasUnsavedCode)
        {
            UnsavedCodeBackup = CurrentEditorText;
            HasUnsavedCodeBackup = true;
            Trace.TraceInformation("Creating a backup of the current editor text, since there have been unsaved changes.");
        }
        // Reloads the text from the schema object held by the base class, not from the message.
        CurrentEditorText = _ResourceSchema.bXAML;
        HasUnsavedCode = false;
    }
    
    public override bool CanTestCode
    {
        get => _CanTestCode;
        // SetProperty raises a change notification only when the value actually changes.
        set => SetProperty(ref _CanTestCode, value);     
    }
    
    protected override clsSchemaXAML CreateResourceSchema()
    {
        return new clsSchemaXAML { sName = _GlobalResourcesIdentifier, bez = "Global avalonia resources", bXAML = _GlobalResourcesHelperText };
    }

    protected override clsSchemaXAML FindCachedResourceSchema()
    {
        // The comparison ignores case, so a cached "_globalresources_avalonia" also matches. If no
        // entry matches, the result is null.
        return _Cache.CachedSchemaXAML.FirstOrDefault(x => x.sName.Equals(_GlobalResourcesIdentifier, StringComparison.OrdinalIgnoreCase));
    }
    protected override async Task TestCode()
    {
        await Task.CompletedTask;
    }

    /// <summary>
    /// Undoes the registration made in the constructor.
    /// </summary>
    public void CleanUp()
    {
        UnregisterViewModelMessageHandler();
    }
}
