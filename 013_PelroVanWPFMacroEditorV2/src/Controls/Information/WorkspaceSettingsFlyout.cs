/*
 * Hosts the workspace settings view in a user control that builds its own private dependency
 * container, so the view, its view model and a WeakReferenceMessenger exist once per control
 * instance. The parent passes values in through SetInitValues and Show, which run commands on the
 * container's view model, and gets results back through three public events. While loaded, the
 * control listens on its messenger and turns each incoming message into the matching event. Each
 * time IsFlyoutOpen becomes true, it sends a message asking for the overview page.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using CommunityToolkit.Mvvm.Messaging;
using Microsoft.Extensions.DependencyInjection;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using PelroVan.WPF.MacroEditorV2.Views;

namespace PelroVan.WPF.MacroEditorV2.Controls.Information;

/// <summary>
/// Interaction logic for WorkspaceSettingsFlyout.xaml
/// </summary>
public partial class WorkspaceSettingsFlyout : UserControl, INotifyPropertyChanged
{
    public WorkspaceSettingsFlyout()
    {
        InitializeComponent();
        // The container has to exist before the messenger and view can be resolved from it. The
        // resolved view then replaces whatever InitializeComponent put into Content.
        _ServiceProvider = InitDependencyContainer();
        _Messenger = _ServiceProvider.GetRequiredService<IMessenger>();

        Content = _ServiceProvider.GetRequiredService<WorkspaceSettingsView>();
    }

    private readonly IServiceProvider _ServiceProvider;
    private readonly IMessenger _Messenger;

    #region Events Sent To Parent

    public event EventHandler<SaveCurrentSettingsEventArgs>? SettingsSaved;
    public event EventHandler<OpenCacheAnalysisWindowEventArgs>? OpenCacheAnalysisRequest;
    public event EventHandler<SaveCurrentEditorConfigurationEventArgs>? SaveCurrentEditorConfigurationRequest;

    #endregion Events Sent To Parent

    #region Initial Passed Values

    public void SetInitValues(WorkspaceSettings? settings)
    {
        // Scoped services resolved from the root provider come back as the same instance each
        // time, so SetInitValues and Show act on one shared view model.
        var settingsVm = _ServiceProvider.GetRequiredService<WorkspaceSettingsViewModel>();
        var setInitSettingsCommand = settingsVm.SetInitSettingsCommand;

        // The command runs only if CanExecute accepts the settings, which may be null; otherwise
        // the call does nothing.
        if (setInitSettingsCommand.CanExecute(settings))
            setInitSettingsCommand.Execute(settings);
    }

    public void Show(WorkspaceSetting setting)
    {
        var settingsVm = _ServiceProvider.GetRequiredService<WorkspaceSettingsViewModel>();
        var aboutCommand = settingsVm.NavigateToSettingPageCommand;

        if (aboutCommand.CanExecute(setting))
            aboutCommand.Execute(setting);
    }

    #endregion Initial Passed Values

    #region Controls DependencyInjection

    /// <summary>
    /// Runs once per control instance, so two flyouts get separate messengers and never receive
    /// each other's messages.
    /// </summary>
    private static IServiceProvider InitDependencyContainer()
    {
        var collection = new ServiceCollection();

        collection.AddSingleton<IMessenger>(new WeakReferenceMessenger());
        RegisterViewModels(collection);
        RegisterViews(collection);

        return collection.BuildServiceProvider();
    }

    private static void RegisterViewModels(IServiceCollection collection)
    {
        collection.AddScoped<WorkspaceSettingsViewModel>();
    }
    private static void RegisterViews(IServiceCollection collection)
    {
        collection.AddScoped<WorkspaceSettingsView>();
    }

    #endregion Controls DependencyInjection

    #region IsFlyoutOpen DependencyProperty

    public static readonly DependencyProperty IsFlyoutOpenProperty =
        DependencyProperty.Register(nameof(IsFlyoutOpen), typeof(bool), typeof(WorkspaceSettingsFlyout), new PropertyMetadata(false, IsFlyoutOpenPropertyChanged));

    public bool IsFlyoutOpen
    {
        get => (bool)GetValue(IsFlyoutOpenProperty);
        set => SetValue(IsFlyoutOpenProperty, value);
    }

    private static void IsFlyoutOpenPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        // Only a change to true sends the message and closing sends nothing, so each opening
        // requests the Overview page.
        if (d is WorkspaceSettingsFlyout settings && e.NewValue is bool isOpen && isOpen)
        {
            settings._Messenger.Send(new NavigateToSettingsPageMessage(WorkspaceSetting.Overview));
        }
    }
    #endregion IsFlyoutOpen DependencyProperty

    #region INotifyPropertyChanged Implementation

    /// <summary>
    /// Skips both the assignment and the notification when Equals reports the values equal. Any
    /// exception raised here or in a PropertyChanged handler is written to debug output and
    /// swallowed.
    /// </summary>
    protected void SetProperty<T>(ref T property, T value, [CallerMemberName] string propertyName = "")
    {
        try
        {
            if (Equals(property, value))
                return;

            property = value;
            OnPropertyChanged(propertyName);
        }
        catch (Exception e)
        {
            System.Diagnostics.Debug.WriteLine(e);
        }
    }

    public event PropertyChangedEventHandler? PropertyChanged;
    protected void OnPropertyChanged([CallerMemberName] string property = "")
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(property));
    }

    #endregion INotifyPropertyChanged Implementation

    #region Control Lifetime & Messages

    /// <summary>
    /// Registering on Loaded and removing on Unloaded ties message handling to the control being
    /// loaded, so messages sent while it is unloaded are not handled here.
    /// </summary>
    private void Control_Loaded(object sender, RoutedEventArgs e)
    {
        _Messenger.Register<SaveCurrentSettingsMessage>(this, HandleSaveCurrentSettingsMessage);
        _Messenger.Register<RequestToOpenCacheAnalysisWindowMessage>(this, HandleRequestToOpenCacheAnalysisWindowMessage);
        _Messenger.Register<SaveCurrentConfigurationMessage>(this, HandleSaveCurrentConfigurationMessage);
    }

    private void Control_Unloaded(object sender, RoutedEventArgs e)
    {
        _Messenger.Unregister<SaveCurrentSettingsMessage>(this);
        _Messenger.Unregister<RequestToOpenCacheAnalysisWindowMessage>(this);
        _Messenger.Unregister<SaveCurrentConfigurationMessage>(this);
    }

    /// <summary>
    /// Passes the settings carried by the message unchanged to SettingsSaved.
    /// </summary>
    private void HandleSaveCurrentSettingsMessage(object sender, SaveCurrentSettingsMessage m)
    {
        var settings = m.Settings;

        OnSettingsSaved(settings);
    }
    /// <summary>
    /// These requests pass no data on, so fresh empty event args are raised.
    /// </summary>
    private void HandleRequestToOpenCacheAnalysisWindowMessage(object sender, RequestToOpenCacheAnalysisWindowMessage m)
    {
        OpenCacheAnalysisRequest?.Invoke(this, new OpenCacheAnalysisWindowEventArgs());
    }
    private void HandleSaveCurrentConfigurationMessage(object sender, SaveCurrentConfigurationMessage m)
    {
        SaveCurrentEditorConfigurationRequest?.Invoke(this, new SaveCurrentEditorConfigurationEventArgs());
    }

    #endregion Control Lifetime & Messages

    #region Raise Events To Parent

    protected void OnSettingsSaved(WorkspaceSettings settings)
    {
        SettingsSaved?.Invoke(this, new SaveCurrentSettingsEventArgs(settings));
    }

    #endregion Raise Events To Parent
}
