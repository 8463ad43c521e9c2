/*
 * Registration helpers: AllowLazyInitialization adds a Lazy<T> registration backed by
 * LazyService<T> for the most recently added service, and AddIfNotExists registers an
 * implementation only while the service type is unregistered.
 */
using Microsoft.Extensions.DependencyInjection;

using SiMon_Common.DependencyInjection;

namespace SiMon_Common.Extensions;

public static class IServiceCollectionExtensions
{
    public static IServiceCollection AllowLazyInitialization(this IServiceCollection services)
    {
        // Must be called right after the registration it applies to; on an empty collection the
        // index is -1 and the indexer throws.
        var newService = services[services.Count - 1];

        var lazyType = typeof(Lazy<>).MakeGenericType(newService.ServiceType);

        var lazyServiceType = typeof(LazyService<>).MakeGenericType(newService.ServiceType);
        
        // Lazy<T> gets the same lifetime, and each LazyService instance resolves T from a scope it
        // creates itself.
        services.Add(new ServiceDescriptor(lazyType, lazyServiceType, newService.Lifetime));

        return services;
    }

    public static IServiceCollection AddIfNotExists<TService, TImplementation>(this IServiceCollection services,
                                                                               ServiceLifetime lifetime = ServiceLifetime.Singleton)
        where TService : class
        where TImplementation : class, TService
    {
        if (services.Any(x => x.ServiceType == typeof(TService))) return services;

        // A lifetime outside these three cases adds nothing.
        switch (lifetime)
        {
            case ServiceLifetime.Singleton:
                services.AddSingleton<TService, TImplementation>();
                break;

            case ServiceLifetime.Scoped:
                services.AddScoped<TService, TImplementation>();
                break;

            case ServiceLifetime.Transient:
                services.AddTransient<TService, TImplementation>();
                break;
        }

        return services;
    }
}
