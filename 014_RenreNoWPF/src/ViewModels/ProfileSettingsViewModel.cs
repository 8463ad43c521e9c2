/*
 * A settings view model for a user profile, with two on/off options and a flyout that explains
 * each option. Changing an option triggers the PropertyChanged handler, which copies the value
 * into the profile and saves it through the local storage service. LoadAppSettings fills the
 * options from the profile and sets a loading flag so those assignments are not saved back. The
 * flyout text comes from a static dictionary keyed by property name, filled once by the static
 * constructor.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using RenreNo.WPF.Interfaces.Services;

namespace RenreNo.WPF.ViewModels;

public class ProfileSettingsViewModel : DevOpsViewModelBase
{
    private readonly clsUserProfile _Profile;
    private readonly ILocalStorageService _LocalStorageService;
    private readonly InstanceSettings _InstanceSettings;

    /// <summary>
    /// While true, the PropertyChanged handler returns at once, so copying values from the profile
    /// does not trigger a save.
    /// </summary>
    private bool _CurrentlyLoading;

    private bool _ForceRouterConnection;
    private bool _UseQuickSave;

    public ProfileSettingsViewModel(clsUserProfile? profile, InstanceSettings instanceSettings, ILocalStorageService localStorageService, IMessageService messageService, ILogger logger) : base(messageService, logger)
    {
        _Profile = profile;
        _LocalStorageService = localStorageService;
        _InstanceSettings = instanceSettings;
        PropertyChanged += SettingsViewModel_PropertyChanged;
    }

    /// <summary>
    /// Only the two option properties are handled; changes to the flyout properties fall through
    /// the switch without doing anything.
    /// </summary>
    private void SettingsViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        if (_CurrentlyLoading) return;

        switch (e.PropertyName)
        {
            case nameof(ForceRouterConnection):
                _Profile.ForceRouterConnection = ForceRouterConnection;
                _LocalStorageService.UpdateOrInsertUserProfile(_Profile);

                Trace.TraceInformation($"{nameof(ForceRouterConnection)} is now {ForceRouterConnection}");
                break;
            case nameof(UseQuickSave):
                // The value is read once so that the profile, storage and InstanceSettings all
                // receive the same value.
                var val = UseQuickSave;
                _Profile.UseQuickSave = val;
                _LocalStorageService.UpdateOrInsertUserProfile(_Profile);
                // Unlike ForceRouterConnection, UseQuickSave is also copied into the shared
                // InstanceSettings object.
                _InstanceSettings.UseQuickSave = val;

                Trace.TraceInformation($"{nameof(UseQuickSave)} is now {val}");
                break;
        }
    }

    public IAsyncRelayCommand LoadAppSettingsCommand => new AsyncRelayCommand(LoadAppSettings);

    /// <summary>
    /// The finally block clears the loading flag even if reading the profile throws, so later user
    /// changes are still saved. The method does no asynchronous work; it awaits an already
    /// completed task.
    /// </summary>
    private async Task LoadAppSettings()
    {
        try
        {
            _CurrentlyLoading = true;

            ForceRouterConnection = _Profile.ForceRouterConnection;
            UseQuickSave = _Profile.UseQuickSave;

            await Task.CompletedTask;
        }
        finally
        {
            _CurrentlyLoading = false;
        }
    }

    public clsUserProfile Profile => _Profile;

    public bool ForceRouterConnection
    {
        get => _ForceRouterConnection;
        set => SetProperty(ref _ForceRouterConnection, value);
    }
    public bool UseQuickSave
    {
        get => _UseQuickSave;
        set => SetProperty(ref _UseQuickSave, value);
    }

    #region Detail messages

    /// <summary>
    /// The can-execute check accepts every argument; empty names are handled inside
    /// OpenDetailFlyout instead.
    /// </summary>
    public IAsyncRelayCommand OpenDetailFlyoutCommand => new AsyncRelayCommand<string>(OpenDetailFlyout, (_) => true);
    public IAsyncRelayCommand CloseDetailFlyoutCommand => new AsyncRelayCommand(CloseDetailFlyout);

    private bool _IsFlyoutOpen;
    public bool IsFlyoutOpen
    {
        get => _IsFlyoutOpen;
        set => SetProperty(ref _IsFlyoutOpen, value);
    }

    private string _DetailPropertyName = "";
    public string DetailPropertyName
    {
        get => _DetailPropertyName;
        set => SetProperty(ref _DetailPropertyName, value);
    }

    private string _DetailPropertyDescription = "";
    public string DetailPropertyDescription
    {
        get => _DetailPropertyDescription;
        set => SetProperty(ref _DetailPropertyDescription, value);
    }

    /// <summary>
    /// The flyout is always closed and cleared first, so a null or whitespace item leaves it
    /// closed. For example, an item of "UseQuickSave" shows its stored message, and a name with no
    /// entry shows "No description".
    /// </summary>
    private async Task OpenDetailFlyout(string? item)
    {
        await CloseDetailFlyout();

        if (string.IsNullOrWhiteSpace(item)) return;

        DetailPropertyName = item;
        DetailPropertyDescription = _DetailMessages.TryGetValue(item, out var message) && message is not null ? message : "No description";

        IsFlyoutOpen = true;
    }

    private async Task CloseDetailFlyout()
    {
        IsFlyoutOpen = false;
        DetailPropertyName = "";
        DetailPropertyDescription = "";

        await Task.CompletedTask;
    }

    /// <summary>
    /// The dictionary is keyed by property names from nameof, so renaming a property keeps its
    /// message linked to it.
    /// </summary>
    private static readonly Dictionary<string, string> _DetailMessages = new();

    static ProfileSettingsViewModel()
    {
        FillDetailMessages();
    }
    private static void FillDetailMessages()
    {
        AddDetailMessage(nameof(ForceRouterConnection), "Forces a router connection if the profile is set to remote.");
        AddDetailMessage(nameof(UseQuickSave), "Allows to transfer data to host directly when saving instead of saving to memory first.");
    }
    private static void AddDetailMessage(string propertyName, string detailMessage)
    {
        // TryAdd keeps the first message when a property name is added twice.
        _DetailMessages.TryAdd(propertyName, detailMessage);
    }
    #endregion
}
