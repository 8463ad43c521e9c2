/*
 * Returns every IPackageContentLoader registered in the service provider, resolving them again on
 * each Get call; the sequence is empty when none are registered.
 */
using Microsoft.Extensions.DependencyInjection;
using SiMon_Common.Packages.Contracts;
using System;
using System.Collections.Generic;

namespace SiMon_Common.Packages.Factories;

public class PackageFileContentLoaderFactory(
    IServiceProvider serviceProvider)
    : IPackageContentLoaderFactory
{
    private readonly IServiceProvider _ServiceProvider = serviceProvider;

    public IEnumerable<IPackageContentLoader> Get()
        => _ServiceProvider.GetServices<IPackageContentLoader>();
}
