/*
 * Sets up dependency injection for the WPF application in two tiers: an application-level service
 * collection filled step by step, and a per-session main-view provider derived from it.
 * AddConfiguration must run before AddBasicServices so the router address is known, and
 * AddBasicServices must run before AddMessageServices, CreateMainViewServiceCollection or any
 * settings method, because those build a provider from the shared collection and resolve services
 * that must already be registered. CreateMainViewServiceCollection copies resolved application
 * instances plus session objects into a fresh collection, and BuildMainViewServiceProvider
 * resolves them again, adds editor, package and websocket services and calls three abstract hooks
 * for subclasses. The settings methods load stored values, with defaults, into the static
 * AppSettings or write those defaults back.
 */
using System.Globalization;
using System.Windows;
using CommunityToolkit.Mvvm.Messaging;
using CryptoLib;
using MahApps.Metro.Controls;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using OneOf.Types;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Languages;
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Interfaces;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.MacroEditor;
using SiMon_Common.MacroEditor.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.Packages;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.PackageStorage;
using SiMon_Common.Services;
using SiMon_Common.Services.Docker;
using SiMon_Common.Services.Notifications;
using PelroVan.WPF.MacroEditorV2.Extensions;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.Services;
using PelroVan.WPF.Services;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using RenreNo.WPF.Services;
using RenreNo.WPF.Websocket;
using GarroDor.Instance;
using GarroDor.Library;
using SiMon_XAML_DLL;
using SimonVis;
using static SiMon_Logging.clsMainLogger;
using SiMon_Logging;
using ControlzEx.Theming;
using MahApps.Metro.Theming;
using System.Windows.Markup;
using SiMon_Compilation.Core;

using System.Xml.Serialization;
using Microsoft.CodeAnalysis;

namespace RenreNo.WPF;

/// <summary>
/// Base for the application's startup wiring; subclasses supply only the main-view hooks, while the
/// application-level collection, shared messenger and settings loading live here.
/// </summary>
public abstract class Bootstrapper
{
    /// <summary>
    /// Application-level registrations accumulate here across the Add* calls. Every BuildProvider
    /// call builds a new provider from it, so services registered by type get a separate instance
    /// in each provider, while those registered as ready objects are the same object everywhere.
    /// </summary>
    private readonly IServiceCollection _ServiceCollection = new ServiceCollection();
    /// <summary>
    /// WeakReferenceMessenger.Default is a process-wide static, so every Bootstrapper instance and
    /// every handler added through AddMessageHandler share this one messenger.
    /// </summary>
    private readonly IMessenger _DialogMessenger = WeakReferenceMessenger.Default;
    private readonly string _LoggingSystem;
    /// <summary>
    /// Stays null until AddConfiguration runs; AddBasicServices then falls back to local defaults
    /// for the router.
    /// </summary>
    private DevOpsConfiguration? _DevOpsConfiguration;
    /// <summary>
    /// Internal constructor on an abstract class: only subclasses in this assembly can create a
    /// bootstrapper. The name is handed to the extended logger in AddBasicServices.
    /// </summary>
    internal Bootstrapper(string loggingSystem)
    {
        _LoggingSystem = loggingSystem;
    }
    /// <summary>
    /// Parses the command line through the switch mappings, registers both the raw IConfiguration
    /// and the wrapped DevOpsConfiguration as singletons, and keeps the wrapper for
    /// AddBasicServices. Calling it twice adds a second registration of each, and single resolution
    /// then returns the later one.
    /// </summary>
    internal DevOpsConfiguration AddConfiguration(string[] args)
    {
        var switchMappings = DevOpsConfiguration.GetSwitchMappings();

        var builder = new ConfigurationBuilder();
        builder.AddCommandLine(args, switchMappings);

        var configuration = builder.Build();
        var devOpsConfiguration = new DevOpsConfiguration(configuration);
        // Prints the parsed parameters once, before anything is registered.
        devOpsConfiguration.PrintParameter();

        _ServiceCollection.AddSingleton<IConfiguration>(configuration);
        _ServiceCollection.AddSingleton(devOpsConfiguration);
        _DevOpsConfiguration = devOpsConfiguration;

        return devOpsConfiguration;
    }
    /// <summary>
    /// Registers the core application services. The crypto, credential and storage objects are
    /// built here by hand as a chain (crypt into crypto service, credential handler into credential
    /// service into local storage), so exactly these instances are shared by every provider built
    /// later; the rest are registered by type and created on first resolve.
    /// </summary>
    internal void AddBasicServices()
    {
        var extendedLogger = new clsExtendedLogger(_LoggingSystem);
        var cacheService = new CacheService(extendedLogger);
        // The key material comes from constants on clsCacheBase; the same values are used wherever
        // this crypto service is injected.
        ICrypt crypt = new CryptWithSalt(clsCacheBase.AES_Pass, clsCacheBase.AES_Salt);
        ICryptoService crypto = new DefaultCryptoService(crypt);
        ICredentialHandler credentialHandler = new WindowsCredentialHandler();
        ICredentialService credentialService = new DefaultCredentialService(credentialHandler);
        ILocalStorageService localStorage = new DefaultLocalStorageService(credentialService);
        // The relay router is taken from the router-ip/router-port switches; without them this machine.
        var routerIP = string.IsNullOrWhiteSpace(_DevOpsConfiguration?.RouterIP) ? "127.0.0.1" : _DevOpsConfiguration.RouterIP;
        // The router port falls back to 80 when the configuration gives no value, for example when
        // AddConfiguration was not called first.
        var hostLoginService = new DefaultHostLoginService(routerIP, _DevOpsConfiguration?.RouterPort ?? 80, 80);

        _ServiceCollection.AddSingleton<ICacheService>(cacheService);
        _ServiceCollection.AddSingleton<IHostLoginService>(hostLoginService);
        _ServiceCollection.AddSingleton<IExtendedLogger>(extendedLogger);
        // Forwards ILogger to the IExtendedLogger registration, so both interfaces resolve to the
        // one extendedLogger object.
        _ServiceCollection.AddSingleton<ILogger>(services => services.GetRequiredService<IExtendedLogger>());
        _ServiceCollection.AddSingleton<ICryptoService>(crypto);
        _ServiceCollection.AddSingleton<ICredentialService>(credentialService);
        _ServiceCollection.AddSingleton<ILocalStorageService>(localStorage);
        
        // Type registrations from here on: each provider built from this collection creates its
        // own instance when the service is first resolved, so two BuildProvider calls yield two
        // CleanUpService objects, for example.
        _ServiceCollection.AddSingleton<ICleanUpService, CleanUpService>();
        _ServiceCollection.AddSingleton<IXamlParserService, DefaultXamlParserService>();
        _ServiceCollection.AddSingleton<IValidItemNameService, ValidItemNameService>();
        _ServiceCollection.AddSingleton<ILocalisationService, LocalisationService>();
        _ServiceCollection.AddSingleton<IVersionNumberService, DefaultVersionNumberService>();
        _ServiceCollection.AddSingleton<IDispatcherService, WindowsDispatcherService>();
        _ServiceCollection.AddSingleton<IProfileStringService, ProfileStringService>();
        _ServiceCollection.AddSingleton<IHostInstanceBuilder, HostInstanceBuilder>();
        _ServiceCollection.AddSingleton<IDockerService, DockerService>();
        _ServiceCollection.AddSingleton<IMsSqlDockerDatabaseService, MsSqlDockerDatabaseService>();
        _ServiceCollection.AddSingleton<IUnsavedContentStorage, UnsavedContentStorage>();
        _ServiceCollection.AddSingleton<IEditorMacroSNameGenerator, EditorMacroSNameGenerator>();
        _ServiceCollection.AddSingleton<ICommunicationService, DefaultCommunicationService>();
        _ServiceCollection.AddSingleton<INotificationManagerService, NotificationManagerService>();
        _ServiceCollection.AddSingleton<INotificationDetailHandler, NotificationDetailHandler>();
        _ServiceCollection.AddSingleton<IActivityLogService, ActivityLogService>();
    }
    /// <summary>
    /// Needs AddBasicServices first, because it resolves ILocalStorageService from a provider built
    /// just for that; since local storage was registered as an object, the dialog service receives
    /// the same instance as everyone else. The dialog service is bound to the given window and the
    /// shared messenger.
    /// </summary>
    internal void AddMessageServices(MetroWindow window)
    {
        var provider = BuildProvider();
        var localStorageService = provider.GetRequiredService<ILocalStorageService>();

        IMessenger messenger = _DialogMessenger;
        ISimonDialogService dialogService = new MetroDialogService(localStorageService, messenger, window, true);

        _ServiceCollection.AddSingleton(messenger);
        _ServiceCollection.AddSingleton(dialogService);
        // Forwards IBasicDialogService to the ISimonDialogService registration so both resolve to
        // the same dialog service object.
        _ServiceCollection.AddSingleton<IBasicDialogService>(provider => provider.GetRequiredService<ISimonDialogService>());
        _ServiceCollection.AddSingleton<IMessageService, MessageService>();
        _ServiceCollection.AddSingleton<IProfileLoginService, ProfileLoginService>();
    }
    /// <summary>
    /// Reset unregisters every recipient from the shared messenger, including handlers added
    /// through AddMessageHandler, and Cleanup trims its internal tables. Clearing the collection
    /// drops all registrations, so the Add* steps must be repeated in order before building a
    /// provider again.
    /// </summary>
    internal void CleanUpMessengerAndServices()
    {
        _DialogMessenger.Reset();
        _DialogMessenger.Cleanup();
        _ServiceCollection.Clear();
    }
    /// <summary>
    /// Registers a handler on the shared default messenger. The messenger keeps only a weak
    /// reference to the receiver, and registering the same receiver twice for the same message type
    /// makes Register throw.
    /// </summary>
    internal void AddMessageHandler<TMessage>(object receiver, MessageHandler<object, TMessage> handler)
        where TMessage : class
    {
        IMessenger messenger = _DialogMessenger;
        messenger.Register(receiver, handler);
    }
    /// <summary>
    /// Builds the seed collection for one main-view session. It registers the session objects
    /// (socket, profile and the cache chosen by identifier) and then copies the resolved
    /// application-level instances in, so the session shares them. It resolves IMessenger,
    /// ISimonDialogService and IMessageService, so AddMessageServices must have run first or
    /// GetRequiredService throws.
    /// </summary>
    internal IServiceCollection CreateMainViewServiceCollection(IWebsocket socket, clsUserProfile profile, string identifier)
    {
        var services = new ServiceCollection();
        var sp = BuildProvider();

        var cacheService = sp.GetRequiredService<ICacheService>();
        // The cache returned for this identifier is registered under both DevOpsCache and
        // clsCacheBase, so either type resolves to this same object.
        DevOpsCache cache = cacheService.GetCache(identifier);
        clsCacheBase baseCache = cache;
        services.AddSingleton(cache);
        services.AddSingleton(baseCache);
        services.AddSingleton<clsUserProfile>(profile);
        services.AddSingleton(socket);
        services.AddSingleton<IActivityLogService,ActivityLogService>();
        services.AddSingleton<IConfigIssuesService, ConfigIssuesService>();
        services.AddSingleton<IDuplicateResourceKeyFinderService, DuplicateResourceKeyFinderService>();
        services.AddSingleton<IDataKonfigNameService,DataKonfigNameService>();
        services.AddSingleton<IConfigChangesTrackerService, ConfigChangesTrackerService>();
        services.AddSingleton<IEditorMacroSNameGenerator, EditorMacroSNameGenerator>();

        // Copying resolved instances instead of type registrations keeps a single shared object
        // between the application provider and the session, rather than a second instance per
        // provider.
        services.AddSingleton(sp.GetRequiredService<ILogger>());
        services.AddSingleton(sp.GetRequiredService<IExtendedLogger>());
        services.AddSingleton(sp.GetRequiredService<ICredentialService>());
        services.AddSingleton(sp.GetRequiredService<ILocalStorageService>());
        services.AddSingleton(sp.GetRequiredService<ILocalisationService>());
        services.AddSingleton(sp.GetRequiredService<IXamlParserService>());
        services.AddSingleton(sp.GetRequiredService<IValidItemNameService>());
        services.AddSingleton(sp.GetRequiredService<IDispatcherService>());
        services.AddSingleton(sp.GetRequiredService<IVersionNumberService>());
        services.AddSingleton(sp.GetRequiredService<IUnsavedContentStorage>());
        services.AddSingleton(sp.GetRequiredService<ICleanUpService>());
        services.AddSingleton(sp.GetRequiredService<IMessenger>());
        services.AddSingleton(sp.GetRequiredService<ISimonDialogService>());
        services.AddSingleton(sp.GetRequiredService<IMessageService>());
        services.AddSingleton(sp.GetRequiredService<ICommunicationService>());
        services.AddSingleton(sp.GetRequiredService<INotificationManagerService>());
        services.AddSingleton(sp.GetRequiredService<INotificationDetailHandler>());
        services.AddSingleton(sp.GetRequiredService<IActivityLogService>());

        return services;
    }
    /// <summary>
    /// Turns the seed collection into the final main-view provider. It first builds an intermediate
    /// provider to resolve the seed services, then registers those objects and many new services in
    /// a fresh collection. The collection must also contain an InstanceSettings registration, which
    /// CreateMainViewServiceCollection does not add, or the resolve below throws.
    /// </summary>
    internal IServiceProvider BuildMainViewServiceProvider(IServiceCollection collection)
    {
        var provider = collection.BuildServiceProvider();
        var cache = provider.GetRequiredService<DevOpsCache>();
        var changeTracker = provider.GetRequiredService<IConfigChangesTrackerService>();
        var websocket = provider.GetRequiredService<IWebsocket>();
        var extLogger = provider.GetRequiredService<IExtendedLogger>();
        var logger = provider.GetRequiredService<ILogger>();
        var messenger = provider.GetRequiredService<IMessenger>();
        var dialogService = provider.GetRequiredService<ISimonDialogService>();


        var services = new ServiceCollection();
        services.AddSingleton(cache);
        services.AddSingleton<clsCacheBase>(cache);
        services.AddSingleton(changeTracker);
        services.AddSingleton(provider.GetRequiredService<clsUserProfile>());
        services.AddSingleton(provider.GetRequiredService<InstanceSettings>());
        services.AddSingleton(websocket);
        services.AddSingleton(logger);
        services.AddSingleton(extLogger);

        // The window is registered only when the dialog service's owner is a MetroWindow;
        // otherwise MetroWindow cannot be resolved from the final provider.
        if (dialogService.GetDialogOwner() is MetroWindow window)
        {
            services.AddSingleton(window);
        }

        services.AddSingleton(provider.GetRequiredService<IActivityLogService>());
        services.AddSingleton(provider.GetRequiredService<IDataKonfigNameService>());
        services.AddSingleton(provider.GetRequiredService<IConfigIssuesService>());
        services.AddSingleton(provider.GetRequiredService<IDuplicateResourceKeyFinderService>());
        services.AddSingleton(provider.GetRequiredService<IVersionNumberService>());
        services.AddSingleton(provider.GetRequiredService<ICredentialService>());
        services.AddSingleton(provider.GetRequiredService<ILocalStorageService>());
        services.AddSingleton(provider.GetRequiredService<ILocalisationService>());
        services.AddSingleton(provider.GetRequiredService<IXamlParserService>());
        services.AddSingleton(provider.GetRequiredService<IValidItemNameService>());
        services.AddSingleton(provider.GetRequiredService<IDispatcherService>());
        services.AddSingleton(provider.GetRequiredService<ICleanUpService>());
        services.AddSingleton(provider.GetRequiredService<IMessenger>());
        services.AddSingleton(provider.GetRequiredService<ISimonDialogService>());
        services.AddSingleton(provider.GetRequiredService<IMessageService>());
        services.AddSingleton(provider.GetRequiredService<ICommunicationService>());
        services.AddSingleton(provider.GetRequiredService<INotificationManagerService>());
        services.AddSingleton(provider.GetRequiredService<INotificationDetailHandler>());
        services.AddSingleton(provider.GetRequiredService<IActivityLogService>());

        // Services new to the session are registered by type and created inside the final
        // provider, where they can depend on the copied instances above.
        services.AddSingleton<DevOpsSaveDataService>();
        services.AddSingleton<CacheSearchService>();
        services.AddSingleton<IDataKonfigPushService, DataKonfigPushService>();
        services.AddSingleton<IDataKonfigNameService, DataKonfigNameService>();
        services.AddSingleton<IConflictResolver, PackageConflictResolver>();
        services.AddSingleton<IDataKonfigVisibilityService, DataKonfigVisibilityService>();
        services.AddSingleton<HotkeyService>();
        services.AddSingleton<ISchemasTagService, SchemasTagService>();
        services.AddSingleton<IMacroTriggerParserService, MacroTriggerParserService>();
        services.AddSingleton<IAutomaticExportService, AutomaticExportService>();
        services.AddSingleton<ITimeService, TimeService>();
        services.AddSingleton<IFileSystemService, DefaultFileSystemService>();
        services.AddSingleton<IEditorItemFinderService, EditorItemFinderService>();
        services.AddSingleton<IUnsavedContentStorage, UnsavedContentStorage>();
        services.AddSingleton<IGlobalResourceService, GlobalResourceService>();
        services.AddSingleton<IUserCreatedDatakonfigService, UserCreatedDatakonfigService>();
        services.AddSingleton<IEditorMacroSNameGenerator, EditorMacroSNameGenerator>();

        services.AddSingleton<IPageService, DevOpsPageService>();
        services.AddSingleton<IPackageManagerService, PackageManagerService>();
        services.AddSingleton<IHostModuleManager, HostModuleManager>();
        services.AddSingleton<IMacroActiveStateManager, MacroActiveStateManager>();
        services.AddSingleton<IExecuteMacroService, ExecuteMacroService>();

        // The subclass hooks run after the shared and built-in registrations. A hook that
        // registers an already-registered service type wins on single resolution, but only over
        // the registrations made before this call.
        RegisterMainViewCustomLocalServices(services);
        RegisterMainViewViewModels(services);
        RegisterMainViewViews(services);

        // Value is read right away, so the handler is created here from the intermediate
        // provider's cache, socket, change tracker, messenger and logger, and that one object
        // backs all four registrations below, both sender interfaces resolving to its Sender.
        var websocketHandler = new Lazy<IDevOpsWebsocketHandler>(() => new WebsocketHandler(cache, websocket, changeTracker, messenger, logger));
        services.AddSingleton<IDevOpsWebsocketHandler>(websocketHandler.Value);
        services.AddSingleton<IWebsocketHandler>(websocketHandler.Value);
        services.AddSingleton<IDevOpsWebsocketSender>(websocketHandler.Value.Sender);
        services.AddSingleton<IWebsocketSender>(websocketHandler.Value.Sender);

        // Extension methods add the macro editor, package storage, installation and project
        // creation services, the macro editor receiving the session cache.
        services.AddMacroEditor(cache);
        services.AddSingleton<IDatakonfigUpdateService, PackageDatakonfigUpdateService>();
        services.AddPackageStorage<DatakonfigPackageStorageProvider>();
        services.EnablePackageInstallation<DevOpsPackageLoader>();
        services.EnablePackageProjectCreation();

        // The intermediate provider is not kept, but the instances taken from it stay alive
        // through this provider's registrations.
        return services.BuildServiceProvider();
    }
    /// <summary>
    /// Builds a fresh provider from the current application registrations each time, with its own
    /// set of instances for services registered by type.
    /// </summary>
    internal IServiceProvider BuildProvider()
    {
        return _ServiceCollection.BuildServiceProvider();
    }

    protected abstract void RegisterMainViewCustomLocalServices(IServiceCollection collection);
    protected abstract void RegisterMainViewViewModels(IServiceCollection collection);
    protected abstract void RegisterMainViewViews(IServiceCollection collection);
    /// <summary>
    /// Adds a light and a dark turquoise theme, loaded from pack URIs in PelroVan.WPF, to the
    /// ThemeManager so they can be switched to later.
    /// </summary>
    internal void AddThemes()
    {
        var theme = ThemeManager.Current.AddLibraryTheme(
            new LibraryTheme(
                new Uri(@"pack://application:,,,/PelroVan.WPF;component/Themes/Light.SiMonTurquoise.xaml"), MahAppsLibraryThemeProvider.DefaultInstance));

        var theme2 = ThemeManager.Current.AddLibraryTheme(
            new LibraryTheme(
                new Uri(@"pack://application:,,,/PelroVan.WPF;component/Themes/Dark.SiMonTurquoise.xaml"), MahAppsLibraryThemeProvider.DefaultInstance));
    }

    /// <summary>
    /// Builds a provider only to get local storage; this requires AddBasicServices to have run.
    /// </summary>
    internal async Task InitAppSettings()
    {
        var provider = BuildProvider();
        var localStorageService = provider.GetRequiredService<ILocalStorageService>();

        await InitAppSettings(localStorageService);
    }
    /// <summary>
    /// Reads each stored setting, with the given fallback when nothing is stored, into the static
    /// AppSettings, then reloads the dialog confirmation flags too. The fallbacks must match the
    /// values written by SetAppSettingsToDefault, otherwise a reset and a fresh start give
    /// different settings.
    /// </summary>
    internal async Task InitAppSettings(ILocalStorageService localStorageService)
    {
        AppSettings.TimeoutLoginAttempt = await localStorageService.GetStoredTimeoutSetting("TimeoutLoginAttempt", 20);
        AppSettings.TimeoutFetchingInitialData = await localStorageService.GetStoredTimeoutSetting("TimeoutFetchingInitialData", 60);
        AppSettings.TimeoutWaitingForReload = await localStorageService.GetStoredTimeoutSetting("TimeoutWaitingForReload", 25);
        AppSettings.TimeoutTransferringData = await localStorageService.GetStoredTimeoutSetting("TimeoutTransferringData", 30);
        AppSettings.IgnoreBC3500CompilerError = await localStorageService.GetStoredBoolSetting("IgnoreBC3500CompilerError", true);
        AppSettings.AlwaysShowFullDataKonfigInfo = await localStorageService.GetStoredBoolSetting("AlwaysShowFullDataKonfigInfo", false);
        AppSettings.ShowDialogAnimations = await localStorageService.GetStoredBoolSetting("ShowDialogAnimations", false);

        await LoadDialogAppSettings(localStorageService);
    }
    internal async Task LoadDialogAppSettings()
    {
        var provider = BuildProvider();
        var localStorageService = provider.GetRequiredService<ILocalStorageService>();

        await LoadDialogAppSettings(localStorageService);
    }
    /// <summary>
    /// Loads the flags that hide confirmation dialogs; each falls back to false, so a confirmation
    /// is shown until the user has chosen to hide it.
    /// </summary>
    internal static async Task LoadDialogAppSettings(ILocalStorageService localStorageService)
    {
        AppSettings.HideApplyPackageChangesToFullCodeConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("apply_package_changes_to_full_code", false);
        AppSettings.HideHasUnsavedChangesConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("unsaved_changes", false);
        AppSettings.HideHasUntransferredChangesConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("untransferred_changes", false);
        AppSettings.HideLogoutConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("sign_out", false);
        AppSettings.HideMacroEditorItemDeletionConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("macroeditor_remove_items_and_connections_confirmation", false);
        AppSettings.HideMacroEditorAllConnectionDeletionConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("macroeditor_remove_all_connections_confirmation", false);
        AppSettings.HideMacroEditorConnectionDeletionConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("macroeditor_remove_existing_connection", false);
        AppSettings.HideCollectionItemDeletionConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("remove_selected_collection_item", false);
        AppSettings.HideMetaGenDeletionConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("metagen_remove_entries_confirmation", false);
        AppSettings.HidePushPrevDKValueConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("push_prev_value_immediately", false);
        AppSettings.HidePushMultiplePrevDKValuesConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("push_multiple_prev_values_immediately", false);
        AppSettings.HideReloadHostConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("reload_remote_host", false); 
        AppSettings.HideSaveAllUnsavedChangesConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("save_all_unsaved_changes", false);
        AppSettings.HideRemovePageConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("remove_page", false);
        AppSettings.HideTransferToHostWhenSavingConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("transfer_data_when_saving", false);
        AppSettings.HideUninstallPackageConfirmation = await localStorageService.GetStoredDialogConfirmationSetting("uninstall_package", false);
    }
    /// <summary>
    /// Overload that resolves local storage from a newly built provider and delegates.
    /// </summary>
    internal async Task SetAppSettingsToDefault(bool reloadAfterwards = true)
    {
        var provider = BuildProvider();
        var localStorageService = provider.GetRequiredService<ILocalStorageService>();

        await SetAppSettingsToDefault(localStorageService, reloadAfterwards);
    }
    /// <summary>
    /// Writes the same values InitAppSettings uses as fallbacks. With reloadAfterwards true it
    /// calls InitAppSettings, which also reloads the dialog flags; with false, AppSettings keeps
    /// its old values until the next load.
    /// </summary>
    internal async Task SetAppSettingsToDefault(ILocalStorageService localStorageService, bool reloadAfterwards = true)
    {
        await localStorageService.StoreTimeoutSetting("TimeoutLoginAttempt", 20);
        await localStorageService.StoreTimeoutSetting("TimeoutFetchingInitialData", 60);
        await localStorageService.StoreTimeoutSetting("TimeoutWaitingForReload", 25);
        await localStorageService.StoreTimeoutSetting("TimeoutTransferringData", 30);
        await localStorageService.StoreBoolSetting("IgnoreBC3500CompilerError", true);
        await localStorageService.StoreBoolSetting("AlwaysShowFullDataKonfigInfo", false);
        await localStorageService.StoreBoolSetting("ShowDialogAnimations", false);

        if (reloadAfterwards) await InitAppSettings(localStorageService);
    }
    /// <summary>
    /// Overload that resolves local storage from a newly built provider and delegates.
    /// </summary>
    internal async Task SetDialogSettingsToDefault(bool reloadAfterwards = true)
    {
        var provider = BuildProvider();
        var localStorageService = provider.GetRequiredService<ILocalStorageService>();

        await SetDialogSettingsToDefault(localStorageService, reloadAfterwards);
    }
    /// <summary>
    /// Stores false under every key that LoadDialogAppSettings reads, so all confirmations show
    /// again; the store order differs from the load order, which is harmless because each key is
    /// independent.
    /// </summary>
    internal static async Task SetDialogSettingsToDefault(ILocalStorageService localStorageService, bool reloadAfterwards = true)
    {
        await localStorageService.StoreDialogConfirmationSetting("apply_package_changes_to_full_code", false);
        await localStorageService.StoreDialogConfirmationSetting("unsaved_changes", false);
        await localStorageService.StoreDialogConfirmationSetting("untransferred_changes", false);
        await localStorageService.StoreDialogConfirmationSetting("sign_out", false);
        await localStorageService.StoreDialogConfirmationSetting("macroeditor_remove_items_and_connections_confirmation", false);
        await localStorageService.StoreDialogConfirmationSetting("macroeditor_remove_all_connections_confirmation", false);
        await localStorageService.StoreDialogConfirmationSetting("macroeditor_remove_existing_connection", false);
        await localStorageService.StoreDialogConfirmationSetting("remove_selected_collection_item", false);
        await localStorageService.StoreDialogConfirmationSetting("metagen_remove_entries_confirmation", false);
        await localStorageService.StoreDialogConfirmationSetting("push_prev_value_immediately", false);
        await localStorageService.StoreDialogConfirmationSetting("push_multiple_prev_values_immediately", false);
        await localStorageService.StoreDialogConfirmationSetting("reload_remote_host", false);
        await localStorageService.StoreDialogConfirmationSetting("remove_page", false);
        await localStorageService.StoreDialogConfirmationSetting("save_all_unsaved_changes", false);
        await localStorageService.StoreDialogConfirmationSetting("transfer_data_when_saving", false);
        await localStorageService.StoreDialogConfirmationSetting("uninstall_package", false);

        if (reloadAfterwards) await LoadDialogAppSettings(localStorageService);
    }
    /// <summary>
    /// Returns whatever culture the localisation service has stored; callers must handle null,
    /// which the nullable return type allows.
    /// </summary>
    internal async Task<CultureInfo?> GetStoredCulture()
    {
        var provider = BuildProvider();
        var localisationService = provider.GetRequiredService<ILocalisationService>();
        return await localisationService.GetStoredCultureInfo();

    }

}
