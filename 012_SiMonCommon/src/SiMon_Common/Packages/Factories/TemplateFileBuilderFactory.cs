/*
 * Returns the first registered ITemplateFileBuilder that reports AppliesTo<TBuilder>() and is also
 * a TBuilder instance. It returns default, which is null for reference types, when no builder
 * qualifies. Registrations are resolved again on every call.
 */
using Microsoft.Extensions.DependencyInjection;
using SiMon_Common.Packages.Contracts;
using System;
using System.Linq;

namespace SiMon_Common.Packages.Factories;

public class TemplateFileBuilderFactory : ITemplateFileBuilderFactory
{
    private readonly IServiceProvider _ServiceProvider;

    public TemplateFileBuilderFactory(IServiceProvider serviceProvider)
    {
        _ServiceProvider = serviceProvider;
    }

    public TBuilder Get<TBuilder>() where TBuilder : ITemplateFileBuilder
    {
        return _ServiceProvider.GetServices<ITemplateFileBuilder>()
            .Where(x => x.AppliesTo<TBuilder>())
            .OfType<TBuilder>()
            .FirstOrDefault();
    }
}
