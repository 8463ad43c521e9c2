/*
 * Returns every ICacheSectionUpdater registered in the service provider, resolving them again on
 * each Get call; the sequence is empty when none are registered.
 */
using Microsoft.Extensions.DependencyInjection;
using SiMon_Common.Packages.Contracts;
using System;
using System.Collections.Generic;

namespace SiMon_Common.Packages.Factories;

public class CacheUpdaterFactory(
    IServiceProvider serviceProvider)
    : ICacheUpdaterFactory
{
    private readonly IServiceProvider _ServiceProvider = serviceProvider;

    public IEnumerable<ICacheSectionUpdater> Get()
        => _ServiceProvider.GetServices<ICacheSectionUpdater>();
}
