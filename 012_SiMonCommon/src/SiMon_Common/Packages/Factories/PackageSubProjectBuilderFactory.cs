/*
 * Creates package sub-project builders by reflection instead of through the service container. It
 * passes the export container, the options and the factory's shared collaborators as constructor
 * arguments. GetBuilders finds the concrete builder types in the assembly that holds
 * PackageConstants and yields the ones whose project type is selected. Get<TBuilder> creates one
 * known type.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.FileBuilder;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.ProjectBuilder;
using System;
using System.Collections.Generic;
using System.Linq;

namespace SiMon_Common.Packages.Factories;

public class PackageSubProjectBuilderFactory(
    IPackageProjectLocationManager contentLocator,
    ITemplateEvaluatorFactory templateEvaluatorFactory,
    ITemplateFileBuilderFactory templateFileBuilderFactory,
    IExtendedLogger logger)
    : IPackageSubProjectBuilderFactory
{
    private readonly IPackageProjectLocationManager _ContentLocator = contentLocator;
    private readonly ITemplateEvaluatorFactory _TemplateEvaluatorFactory = templateEvaluatorFactory;
    private readonly ITemplateFileBuilderFactory _TemplateFileBuilderFactory = templateFileBuilderFactory;
    private readonly IExtendedLogger _Logger = logger;

    public TBuilder Get<TBuilder>(PackageExportContainer container, ProjectBuilderArguments options) where TBuilder : class, IPackageSubProjectBuilder
    {
        // Activator.CreateInstance picks a constructor that matches these five arguments in this
        // order: container, options, location manager, template file builder factory, logger. A
        // type without such a constructor makes the call throw MissingMethodException.
        var instance = Activator.CreateInstance(typeof(TBuilder), [container, options, _ContentLocator, _TemplateFileBuilderFactory, _Logger]);

        if (instance is not TBuilder builder)
        {
            _Logger.LogError($"Failed to create project builder for type {typeof(TBuilder).Name}");
            // On failure the error is logged and null is returned instead of an exception, so
            // callers must check the result.
            return null!;
        }

        return builder;
    }

    public IEnumerable<IPackageSubProjectBuilder> GetBuilders(PackageExportContainer container, ProjectBuilderArguments options)
    {
        var serviceType = typeof(IPackageSubProjectBuilder);
        var localAssembly = typeof(PackageConstants).Assembly;
        var implementationTypes = localAssembly.GetTypes()
            .Where(x => !x.IsAbstract)
            .Where(x => x.IsAssignableTo(serviceType));

        foreach (var foundService in implementationTypes)
        {
            // Six arguments are passed here, including the template evaluator factory, so each
            // discovered builder needs a matching six-parameter constructor. The method is an
            // iterator, so builders are created lazily and created anew on each enumeration.
            var instance = Activator.CreateInstance(foundService,
            [
                container,
                options,
                _ContentLocator
                , _TemplateEvaluatorFactory
                , _TemplateFileBuilderFactory
                , _Logger
            ]);

            if (instance is not IPackageSubProjectBuilder builder)
                throw new InvalidOperationException("Activation went wrong");

            // Filter by selected project types
            var selectedProjectTypes = options.SelectedProjectTypes;
            // An empty selection means no filtering, so every discovered builder is yielded.
            // Unselected types have already been instantiated by the time this check runs.
            if (selectedProjectTypes.Count > 0)
            {
                var currentType = builder.ProjectType;
                if (!selectedProjectTypes.Contains(currentType))
                {
                    continue; // Skip this project type
                }
            }

            yield return builder;
        }
    }
}
