/*
 * Edits the single XAML schema entry holding global Avalonia styles, found in the cache by a fixed
 * identifier or newly built with starter text. It mirrors the resources view model, but it listens
 * for a different update message. When styles are updated elsewhere, the editor text is replaced
 * with the stored bXAML, after any unsaved text is saved to a backup. The constructor registers
 * with the messenger, and CleanUp must later remove that registration, or the instance keeps
 * handling messages.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Classes;
using RenreNo.WPF.Business.Visual;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Messages;
using RenreNo.WPF.Models;
using System.Diagnostics;

namespace RenreNo.WPF.ViewModels;

public class AvaloniaStylesViewModel : ResourcesViewModelBase, ICleanUp
{
    /// <summary>
    /// It is shared by lookup and creation, so a schema this class creates is the one it finds next
    /// time.
    /// </summary>
    private const string _GlobalResourcesIdentifier = "_GlobalStyles_Avalonia";
    /// <summary>
    /// Initial bXAML for a new styles schema: an XAML comment and two CRLF line breaks.
    /// </summary>
    private const string _GlobalResourcesHelperText = "<!-- Add global styles specifically for avalonia schemas into this file -->\r\n\r\n";
    
    private bool _CanTestCode = false;
    
    public AvaloniaStylesViewModel(DevOpsCache cache, IMessageService messageService, ILogger logger) 
        : base(cache, messageService, logger)
    {
        RegisterViewModelMessageHandler();
    }
    
    private void RegisterViewModelMessageHandler()
    {
        _Messenger.Register<AvaloniaStylesHaveBeenUpdatedMessage>(this,
            HandleAvaloniaStylesHaveBeenUpdatedMessage);
    }

    private void UnregisterViewModelMessageHandler()
    {
        _Messenger.Unregister<AvaloniaStylesHaveBeenUpdatedMessage>(this);
    }
    
    /// <summary>
    /// The backup is taken only when there are unsaved changes, and always before the editor is
    /// overwritten. Clearing HasUnsavedCode last marks the reloaded text as matching storage.
    /// </summary>
    private void HandleAvaloniaStylesHaveBeenUpdatedMessage(object recipient, AvaloniaStylesHaveBeenUpdatedMessage message)
    {
        Trace.TraceInformation("Updating global avalonia resource code.");
        if (HasUnsavedCode)
        {
            UnsavedCodeBackup = CurrentEditorText;
            HasUnsavedCodeBackup = true;
            Trace.TraceInformation("Creating a backup of the current editor text, since there have been unsaved changes.");
        }
        CurrentEditorText = _ResourceSchema.bXAML;
        HasUnsavedCode = false;
    }
    
    public override bool CanTestCode
    {
        get => _CanTestCode;
        // No notification is raised when the same value is assigned again.
        set => SetProperty(ref _CanTestCode, value);     
    }
    
    protected override clsSchemaXAML CreateResourceSchema()
    {
        return new clsSchemaXAML { sName = _GlobalResourcesIdentifier, bez = "Global avalonia styles", bXAML = _GlobalResourcesHelperText };
    }

    protected override clsSchemaXAML FindCachedResourceSchema()
    {
        // Uses an ordinal, case-insensitive match. It returns null when no cached schema carries
        // the identifier.
        return _Cache.CachedSchemaXAML.FirstOrDefault(x => x.sName.Equals(_GlobalResourcesIdentifier, StringComparison.OrdinalIgnoreCase));
    }
    protected override async Task TestCode()
    {
        await Task.CompletedTask;
    }

    /// <summary>
    /// Call this on teardown to stop receiving styles-update messages.
    /// </summary>
    public void CleanUp()
    {
        UnregisterViewModelMessageHandler();
    }
}
