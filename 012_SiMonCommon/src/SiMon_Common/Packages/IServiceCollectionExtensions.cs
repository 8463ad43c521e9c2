/*
 * Registers the package subsystem's services into a Microsoft.Extensions.DependencyInjection
 * service collection. AddPackageStorage and the Enable methods are the entry points a host calls.
 * Each Enable method chains internal Register helpers, so the feature sets share helpers such as
 * RegisterPackageLocator and RegisterPackageFileCreator. Several helpers scan the assembly that
 * holds PackageConstants and register every concrete implementation of an interface, so a new
 * implementing class there is picked up without further wiring. Every method returns the same
 * collection so calls can be chained, and the order of the helper calls matters, because a
 * single-service resolve returns the last registration added.
 */
using Microsoft.Extensions.DependencyInjection;

using SiMon_Common.Extensions;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Interfaces.Templates;
using SiMon_Common.MacroEditor.Interfaces.Services;
using SiMon_Common.MacroEditor.Services;
using SiMon_Common.Packages.CacheUpdate;
using SiMon_Common.Packages.Conflicts;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.ContentLoader;
using SiMon_Common.Packages.ContentLocators;
using SiMon_Common.Packages.Factories;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.MultiplePackages;
using SiMon_Common.Packages.PackageFiles;
using SiMon_Common.Packages.PackageStorage;
using SiMon_Common.Packages.Orchestrators;
using SiMon_Common.Packages.ProjectBuilder;
using SiMon_Common.Packages.Services;
using SiMon_Common.Services;
using SiMon_Common.Services.Templates;

namespace SiMon_Common.Packages;

public static class IServiceCollectionExtensions
{
    /// <summary>
    /// T is the host's own storage implementation; the search service is registered alongside it
    /// with the fixed PackageStorageSearch type.
    /// </summary>
    public static IServiceCollection AddPackageStorage<T>(this IServiceCollection services) where T : class, IPackageStorageProvider
    {
        services.AddIfNotExists<IPackageStorageProvider, T>();
        services.AddIfNotExists<IPackageStorageSearch, PackageStorageSearch>();

        return services;
    }

    /// <summary>
    /// Export to package files needs everything project creation needs, plus the export content
    /// locator and the settings object. The settings instance is registered as a singleton under
    /// its own type, so consumers receive exactly this instance. Calling this method and
    /// EnablePackageProjectCreation on the same collection runs the shared helpers twice, so
    /// scanned types then appear twice when resolved as a collection.
    /// </summary>
    public static IServiceCollection EnablePackageFileCreation(this IServiceCollection services, ExportToPackageFileSettings settings)
    {
        services.AddSingleton(settings);
        // RegisterPackageLocator runs first, so its AddSingleton of PackageProjectManager comes
        // before the AddIfNotExists call for the same interface inside RegisterPackageFileCreator.
        services.RegisterPackageLocator()
                .RegisterPackageLocatorForFileExport()
                .RegisterPackageProjectBuilder()
                .RegisterTemplateProvider()
                .RegisterPackageFileCreator();

        return services;
    }

    /// <summary>
    /// Same chain as file creation but without the export locator, and no
    /// ExportToPackageFileSettings instance is registered here.
    /// </summary>
    public static IServiceCollection EnablePackageProjectCreation(this IServiceCollection services)
    {
        services.RegisterPackageLocator()
                .RegisterPackageProjectBuilder()
                .RegisterTemplateProvider()
                .RegisterPackageFileCreator();

        return services;
    }

    /// <summary>
    /// Installation uses NonInteractivePackageLoader here; the generic overload below is identical
    /// except that the caller picks the IPackageLoader implementation.
    /// </summary>
    public static IServiceCollection EnablePackageInstallation(this IServiceCollection services)
    {
        // The content loader helper adds IPackageFileArchiver only when none is registered yet,
        // which matters when file creation was enabled earlier on the same collection.
        services.RegisterPackageContentLoader()
                .RegisterPackageCacheUpdater();

        services.AddSingleton<IPackageLoader, NonInteractivePackageLoader>();
        services.AddSingleton<IMultiPackageResolver, MultiPackageResolver>();
        services.AddSingleton<IPackageDependencyResolver, PackageDependencyResolver>();
        return services;
    }

    public static IServiceCollection EnablePackageInstallation<TLoader>(this IServiceCollection services) where TLoader : class, IPackageLoader
    {
        services.RegisterPackageContentLoader()
                .RegisterPackageCacheUpdater();

        services.AddSingleton<IPackageLoader, TLoader>();
        services.AddSingleton<IMultiPackageResolver, MultiPackageResolver>();
        services.AddSingleton<IPackageDependencyResolver, PackageDependencyResolver>();
        return services;
    }

    /// <summary>
    /// Registers every concrete ITemplateProvider in this assembly as a singleton under the
    /// interface. Reflection treats interfaces as abstract, so the IsAbstract filter also drops the
    /// service interface itself and any derived interfaces. With several providers, resolving
    /// IEnumerable&lt;ITemplateProvider&gt; yields all of them, while a single resolve yields the
    /// last one added.
    /// </summary>
    internal static IServiceCollection RegisterTemplateProvider(this IServiceCollection services)
    {
        var serviceType = typeof(ITemplateProvider);
        var assembly = typeof(PackageConstants).Assembly;
        // Assembly.GetTypes throws ReflectionTypeLoadException if any type in the assembly cannot
        // be loaded, which stops the whole registration.
        var types = assembly.GetTypes()
                            .Where(x => !x.IsAbstract)
                            .Where(x => x.IsAssignableTo(serviceType));

        foreach (var type in types)
        {
            var descriptor = new ServiceDescriptor(serviceType, type, ServiceLifetime.Singleton);
            services.Add(descriptor);
        }

        services.AddSingleton<ITemplateEvaluatorFactory, TemplateEvaluatorFactory>();
        // Register the built-in provider factory only when no other factory is already registered.
        if (!services.Any(x => x.ServiceType == typeof(ITemplateProviderFactory)))
        {
            services.AddSingleton<ITemplateProviderFactory, TemplateProviderFactory>();
        }

        return services;
    }

    /// <summary>
    /// Template file builders are found by the same scan but registered as transient, so each
    /// resolve creates a new builder instance.
    /// </summary>
    internal static IServiceCollection RegisterPackageFileCreator(this IServiceCollection services)
    {
        var serviceType = typeof(ITemplateFileBuilder);
        var assembly = typeof(PackageConstants).Assembly;
        var types = assembly.GetTypes()
                            .Where(x => !x.IsAbstract)
                            .Where(x => x.IsAssignableTo(serviceType));

        foreach (var type in types)
        {
            var descriptor = new ServiceDescriptor(serviceType, type, ServiceLifetime.Transient);
            services.Add(descriptor);
        }

        services.AddSingleton<ITemplateFileBuilderFactory, TemplateFileBuilderFactory>();
        services.AddSingleton<IVersionFileParser, VersionFileParser>();
        services.AddSingleton<IPackageFileArchiver, PackageFileArchiver>();

        services.AddSingleton<IPackageFileSystemHandler, PackageFileSystemHandler>();
        services.AddSingleton<IPackageFileContentWriter, PackageFileContentWriter>();
        services.AddSingleton<IPackageFileCreator, PackageFileCreator>();
        
        // These three go through AddIfNotExists, unlike the AddSingleton lines above. In
        // EnablePackageFileCreation, IPackageProjectLocationManager has already been added by
        // RegisterPackageLocator by the time this line runs.
        services.AddIfNotExists<IDependencyTracker, MemoryDependencyTracker>();
        services.AddIfNotExists<IFileCreatorService, FileCreatorService>();
        services.AddIfNotExists<IPackageProjectLocationManager, PackageProjectManager>();
        return services;
    }


    /// <summary>
    /// Registers every concrete IPackageContentLoader found in this assembly as transient, then
    /// adds the factory, the manager and the file content loader as singletons.
    /// </summary>
    internal static IServiceCollection RegisterPackageContentLoader(this IServiceCollection services)
    {
        var serviceType = typeof(IPackageContentLoader);
        var assembly = typeof(PackageConstants).Assembly;
        var types = assembly.GetTypes()
                            .Where(x => !x.IsAbstract)
                            .Where(x => x.IsAssignableTo(serviceType));

        foreach (var type in types)
        {
            var descriptor = new ServiceDescriptor(serviceType, type, ServiceLifetime.Transient);
            services.Add(descriptor);
        }

        // Register required services for the content loader
        if (!services.Any(x => x.ServiceType == typeof(IPackageFileArchiver)))
        {
            // The guard keeps a single archiver descriptor when RegisterPackageFileCreator ran
            // earlier. If this helper runs first, RegisterPackageFileCreator still adds its own
            // archiver, and that later one wins for single resolves.
            services.AddSingleton<IPackageFileArchiver, PackageFileArchiver>();
        }
        services.AddSingleton<FileContentLoaderServiceManager>();
        services.AddSingleton<IPackageContentLoaderFactory, PackageFileContentLoaderFactory>();
        services.AddSingleton<IPackageFileContentLoader, PackageFileContentLoader>();

        return services;
    }

    /// <summary>
    /// Registers every concrete ICacheSectionUpdater in this assembly as transient.
    /// addDefaultServices controls only the six fallback services in the block below, and every
    /// call in this file uses the default of true.
    /// </summary>
    internal static IServiceCollection RegisterPackageCacheUpdater(this IServiceCollection services, bool addDefaultServices = true)
    {
        var serviceType = typeof(ICacheSectionUpdater);
        var assembly = typeof(PackageConstants).Assembly;
        var types = assembly.GetTypes()
                            .Where(x => !x.IsAbstract)
                            .Where(x => x.IsAssignableTo(serviceType));

        foreach (var type in types)
        {
            var descriptor = new ServiceDescriptor(serviceType, type, ServiceLifetime.Transient);
            services.Add(descriptor);
        }

        if (addDefaultServices)
        {
            services.AddIfNotExists<IConflictResolver, DefaultConflictResolver>();
            services.AddIfNotExists<ILocalStorageService, MemoryLocalStorageService>();
            services.AddIfNotExists<IPageService, MemoryPageService>();
            services.AddIfNotExists<IDatakonfigUpdateService, MemoryDatakonfigUpdateService>();
            services.AddIfNotExists<ITimeService, TimeService>();
            services.AddIfNotExists<IHostVersionService, HostVersionService>();
        }

        // These singletons are added whatever addDefaultServices is set to.
        services.AddSingleton<CacheUpdateServiceManager>();
        services.AddSingleton<IPackageDependencyChecker, PackageDependencyChecker>();
        services.AddSingleton<ICacheUpdaterFactory, CacheUpdaterFactory>();
        services.AddSingleton<ICacheUpdateService, CacheUpdateService>();
        return services;
    }

    /// <summary>
    /// The sub-project builder factory goes through AddIfNotExists, while the project creator uses
    /// AddSingleton, so running this helper twice adds a second IPackageProjectCreator descriptor.
    /// </summary>
    internal static IServiceCollection RegisterPackageProjectBuilder(this IServiceCollection services)
    {
        services.AddIfNotExists<IPackageSubProjectBuilderFactory, PackageSubProjectBuilderFactory>();
        services.AddSingleton<IPackageProjectCreator, PackageProjectCreator>();
        return services;
    }

    internal static IServiceCollection RegisterPackageLocator(this IServiceCollection services)
    {
        services.AddIfNotExists<ISimonRootEvaluator, SimonRootEvaluator>();

        services.AddSingleton<IPackageProjectLocationManager, PackageProjectManager>();

        // Both locator versions are kept. An IEnumerable<IPackageProjectLocator> resolve returns
        // PackageProjectsV1 and then PackageProjectsV2, and a single resolve returns
        // PackageProjectsV2 because it was added last.
        services.AddSingleton<IPackageProjectLocator, PackageProjectsV1>();
        services.AddSingleton<IPackageProjectLocator, PackageProjectsV2>();
        return services;
    }

    internal static IServiceCollection RegisterPackageLocatorForFileExport(this IServiceCollection services)
    {
        services.AddSingleton<IExportToPackageFileContentLocator, ExportToPackageFile>();
        return services;
    }
}
