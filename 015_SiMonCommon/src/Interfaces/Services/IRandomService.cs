/*
 * Exposes a RandomGenerator<String> named Sha1Generator and registers RandomGeneratorService as
 * its singleton implementation.
 */
using SiMon_Common.Utility;

using Microsoft.Extensions.DependencyInjection;

namespace SiMon_Common.Interfaces.Services;

public partial interface IRandomGeneratorService
{
    public RandomGenerator<String> Sha1Generator { get; }
}

public static class RandomServiceServiceCollectionExtensions
{
    public static IServiceCollection AddRandomGeneratorService(this IServiceCollection services)
    {
        // One instance per service provider; returning services allows chaining.
        services.AddSingleton<IRandomGeneratorService, RandomGeneratorService>();
        return services;
    }
}
