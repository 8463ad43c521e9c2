/*
 * Collects view model types before the DI container is built and registers them all as scoped
 * services in one step. The constructor preloads a fixed default list and its schema subset;
 * callers may add plain types, service and implementation pairs or factories until
 * RegisterViewModels runs, after which every add is silently ignored. RegisterViewModels writes
 * the three lists into the service collection and then registers one ViewModelService instance
 * holding the plain types and the schema types. Pairs and factories become resolvable but never
 * appear in ViewModelService.ViewModelTypes.
 */
using Microsoft.Extensions.DependencyInjection;
using PelroVan.WPF.ViewModels;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.ViewModels;
using RenreNo.WPF.ViewModels.Data;
using RenreNo.WPF.ViewModels.IO;
using RenreNo.WPF.ViewModels.Programming;

namespace RenreNo.WPF.Services;

internal class ViewModelRegisterService
{
    /// <summary>
    /// Registrations go straight into this collection, so RegisterViewModels must run before the
    /// service provider is built for them to take effect.
    /// </summary>
    private readonly IServiceCollection _ServiceCollection;
    /// <summary>
    /// Set only at the end of RegisterViewModels; it blocks both further adds and a second
    /// registration.
    /// </summary>
    private bool _IsRegistered = false;
    /// <summary>
    /// Registered as their own service type and also published as ViewModelService.ViewModelTypes.
    /// </summary>
    private readonly List<Type> _ViewModelImplementationTypes = [];
    private readonly List<(Type ServiceType, Type ImplementationType)> _ViewModelsServiceAndImplementationTypes = [];
    private readonly List<(Type ServiceType, Func<IServiceProvider, object> factory)> _ViewModelFactories = [];
    /// <summary>
    /// Can hold a type twice: adding a default schema type again with isSchemaType true appends a
    /// second entry.
    /// </summary>
    private readonly List<Type> _SchemaTypes = [];

    internal ViewModelRegisterService(IServiceCollection collection)
    {
        _ServiceCollection = collection;

        // Defaults go in before any caller adds, so caller entries follow them; for a type
        // registered twice, a single resolve returns the later registration.
        AddDefaultViewModels();
        AddSchemaTypes();
    }

    internal void AddViewModel<T>(bool isSchemaType = false) => AddViewModel(typeof(T), isSchemaType);

    internal void AddViewModel<TService, TImplementation>(bool isSchemaType = false) 
        where TImplementation : TService 
        => AddViewModel(typeof(TService), typeof(TImplementation), isSchemaType);

    /// <summary>
    /// The class constraint lets Func&lt;IServiceProvider, T&gt; convert to
    /// Func&lt;IServiceProvider, object&gt; by delegate variance.
    /// </summary>
    internal void AddViewModel<T>(Func<IServiceProvider, T> factory) where T : class => AddViewModel(typeof(T), factory);

    internal void AddViewModel(Type implementationType, bool isSchemaType = false)
    {
        if (_IsRegistered)
            return;

        _ViewModelImplementationTypes.Add(implementationType);
        // The schema flag only records the type for ViewModelService; registration is the same
        // either way.
        if (isSchemaType)
            _SchemaTypes.Add(implementationType);
    }

    internal void AddViewModel(Type serviceType, Type implementationType, bool isSchemaType = false)
    {
        if (_IsRegistered)
            return;

        _ViewModelsServiceAndImplementationTypes.Add((serviceType, implementationType));
        if (isSchemaType)
            _SchemaTypes.Add(implementationType);
    }

    internal void AddViewModel(Type serviceType, Func<IServiceProvider, object> factory)
    {
        if (_IsRegistered)
            return;

        // Factories take no schema flag and are never listed in ViewModelService.
        _ViewModelFactories.Add((serviceType, factory));
    }

    internal void RegisterViewModels()
    {
        if (_IsRegistered)
            return;

        // Types go in before the service that lists them; if either step throws, _IsRegistered
        // stays false and a retry would add the types a second time.
        AddViewModelTypesToServiceCollection();
        CreateViewModelService();

        _IsRegistered = true;
    }

    /// <summary>
    /// Every type here is registered as itself and listed in ViewModelTypes.
    /// </summary>
    private void AddDefaultViewModels()
    {
        _ViewModelImplementationTypes.Add(typeof(ApiClassesViewModel));
        _ViewModelImplementationTypes.Add(typeof(ApiKeysViewModel));
        _ViewModelImplementationTypes.Add(typeof(ApiMethodsViewModel));
        _ViewModelImplementationTypes.Add(typeof(AutoBackupViewModel));
        _ViewModelImplementationTypes.Add(typeof(AvaloniaResourcesViewModel));
        _ViewModelImplementationTypes.Add(typeof(AvaloniaStylesViewModel));
        _ViewModelImplementationTypes.Add(typeof(BackgroundMessageDetailViewModel));
        _ViewModelImplementationTypes.Add(typeof(BACNetIPViewModel));
        _ViewModelImplementationTypes.Add(typeof(BACNetViewModel));
        _ViewModelImplementationTypes.Add(typeof(BACNetServerPropertiesViewModel));
        _ViewModelImplementationTypes.Add(typeof(BeckhoffViewModel));
        _ViewModelImplementationTypes.Add(typeof(BeckhoffInstanceAddAddressItemViewModel));
        _ViewModelImplementationTypes.Add(typeof(BeckhoffInstanceAddItemViewModel));
        _ViewModelImplementationTypes.Add(typeof(CommonMacroCodeViewModel));
        _ViewModelImplementationTypes.Add(typeof(ConfigIssuesViewModel));
        _ViewModelImplementationTypes.Add(typeof(ConfiguredUserViewModel));
        _ViewModelImplementationTypes.Add(typeof(ControlNotFoundViewModel));
        _ViewModelImplementationTypes.Add(typeof(CurrentChangesViewModel));
        _ViewModelImplementationTypes.Add(typeof(CurrentCultureViewModel));
        _ViewModelImplementationTypes.Add(typeof(DataKonfigsViewModel));
        _ViewModelImplementationTypes.Add(typeof(DebugMenuViewModel));
        _ViewModelImplementationTypes.Add(typeof(EnvironmentVariablesViewModel));
        _ViewModelImplementationTypes.Add(typeof(ExportViewModel));
        _ViewModelImplementationTypes.Add(typeof(FormulaViewModel));
        _ViewModelImplementationTypes.Add(typeof(FullMacroAssemblyViewModel));
        _ViewModelImplementationTypes.Add(typeof(HostHostCommunicationEditorViewModel));
        _ViewModelImplementationTypes.Add(typeof(HostLogViewModel));
        _ViewModelImplementationTypes.Add(typeof(HostModuleViewModel));
        _ViewModelImplementationTypes.Add(typeof(HtmlSchemasViewModel));
        _ViewModelImplementationTypes.Add(typeof(ImagesViewModel));
        _ViewModelImplementationTypes.Add(typeof(ImportViewModel));
        _ViewModelImplementationTypes.Add(typeof(KNXIPViewModel));
        _ViewModelImplementationTypes.Add(typeof(MacroEditorViewModel));
        _ViewModelImplementationTypes.Add(typeof(MacroReloadViewModel));
        _ViewModelImplementationTypes.Add(typeof(MacrosViewModel));
        _ViewModelImplementationTypes.Add(typeof(MacroTemplatesViewModel));
        _ViewModelImplementationTypes.Add(typeof(ModBusMasterViewModel));
        _ViewModelImplementationTypes.Add(typeof(ModBusMasterAddAddressItemViewModel));
        _ViewModelImplementationTypes.Add(typeof(ModBusSlaveViewModel));
        _ViewModelImplementationTypes.Add(typeof(ModBusSlaveAddItemViewModel));
        _ViewModelImplementationTypes.Add(typeof(MQTTBrokerViewModel));
        _ViewModelImplementationTypes.Add(typeof(OPCClientAddAddressItemViewModel));
        _ViewModelImplementationTypes.Add(typeof(OPCClientAddItemViewModel));
        _ViewModelImplementationTypes.Add(typeof(OPCViewModel));
        _ViewModelImplementationTypes.Add(typeof(PackageBuilderViewModel));
        _ViewModelImplementationTypes.Add(typeof(PackageManagerViewModel));
        _ViewModelImplementationTypes.Add(typeof(ProfileSettingsViewModel));
        _ViewModelImplementationTypes.Add(typeof(RulesViewModel));
        _ViewModelImplementationTypes.Add(typeof(SearchViewModel));
        _ViewModelImplementationTypes.Add(typeof(SettingsViewModel));
        _ViewModelImplementationTypes.Add(typeof(SNMPViewModel));
        _ViewModelImplementationTypes.Add(typeof(SystemSettingsViewModel));
        _ViewModelImplementationTypes.Add(typeof(TACgiDataViewModel));
        _ViewModelImplementationTypes.Add(typeof(TACgiDataAddItemViewModel));
        _ViewModelImplementationTypes.Add(typeof(TACgiNetViewModel));
        _ViewModelImplementationTypes.Add(typeof(TACgiNetAddItemViewModel));
        _ViewModelImplementationTypes.Add(typeof(TAUdpReadViewModel));
        _ViewModelImplementationTypes.Add(typeof(TAUdpReadAddItemViewModel));
        _ViewModelImplementationTypes.Add(typeof(TAUdpWriteAddItemViewModel));
        _ViewModelImplementationTypes.Add(typeof(TAInputViewModel));
        _ViewModelImplementationTypes.Add(typeof(TAOutputViewModel));
        _ViewModelImplementationTypes.Add(typeof(UDPInputViewModel));
        _ViewModelImplementationTypes.Add(typeof(WebsocketStatusViewModel));
        _ViewModelImplementationTypes.Add(typeof(XamarinResourcesViewModel));
        _ViewModelImplementationTypes.Add(typeof(XamlResourcesViewModel));
        _ViewModelImplementationTypes.Add(typeof(XamlSchemasViewModel));
    }

    /// <summary>
    /// All five are also in the default list, so each is resolvable and listed as both a view model
    /// and a schema type.
    /// </summary>
    private void AddSchemaTypes()
    {
        _SchemaTypes.Add(typeof(XamlSchemasViewModel));
        _SchemaTypes.Add(typeof(XamarinResourcesViewModel));
        _SchemaTypes.Add(typeof(XamlResourcesViewModel));
        _SchemaTypes.Add(typeof(AvaloniaResourcesViewModel));
        _SchemaTypes.Add(typeof(AvaloniaStylesViewModel));
    }

    private void AddViewModelTypesToServiceCollection()
    {
        foreach (var implementationType in _ViewModelImplementationTypes)
        {
            // Scoped lifetime gives one instance per scope, shared within it.
            _ServiceCollection.AddScoped(implementationType);
        }

        foreach (var definition in _ViewModelsServiceAndImplementationTypes)
        {
            var serviceType = definition.ServiceType;
            var implementationType = definition.ImplementationType;

            // Resolving serviceType yields an instance of implementationType.
            _ServiceCollection.AddScoped(serviceType, implementationType);
        }

        foreach (var definition in _ViewModelFactories)
        {
            var serviceType = definition.ServiceType;
            var factory = definition.factory;

            // The factory is called once per scope, on the first resolve there.
            _ServiceCollection.AddScoped(serviceType, factory);
        }
    }

    private void CreateViewModelService()
    {
        var viewModelTypes = new ViewModelService();
        // AddRange copies the entries into the service's own lists, so it does not share the
        // private lists.
        viewModelTypes.ViewModelTypes.AddRange(_ViewModelImplementationTypes);
        viewModelTypes.SchemaTypes.AddRange(_SchemaTypes);

        // One instance serves every scope, so its ActiveViewModel is shared application-wide.
        _ServiceCollection.AddSingleton<IViewModelService>(viewModelTypes);
    }
}
