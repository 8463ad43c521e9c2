using System.Collections.Generic;
using SiMon_Common.Packages.FileBuilder;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.ProjectBuilder;

namespace SiMon_Common.Packages.Contracts;

/// <summary>
/// Each request combines a package export container with builder options.
/// </summary>
public interface IPackageSubProjectBuilderFactory
{
    /// <summary>
    /// Gets an IPackageSubProjectBuilder implementation that is capable of creating a SubProject with the provided package export container
    /// along with any given arguments
    /// </summary>
    /// <typeparam name="TBuilder">The specific IPackageSubProjectBuilder</typeparam>
    /// <param name="container">A package export container</param>
    /// <param name="options">The project builder arguments</param>
    /// <returns>An instance of the requested IPackageSubProjectBuilder, else null if not capable of providing</returns>
    TBuilder Get<TBuilder>(PackageExportContainer container, ProjectBuilderArguments options)
        where TBuilder : class, IPackageSubProjectBuilder;

    /// <summary>
    /// Gets all IPackageSubProjectBuilder implementations that are capable of creating SubProjects with the provided package export container
    /// along with any given arguments
    /// </summary>
    /// <param name="container">A package export container</param>
    /// <param name="options">The project builder arguments</param>
    /// <returns>A collection of all IPackageSubProjectBuilder that can be created, else null if not capable of providing</returns>
    IEnumerable<IPackageSubProjectBuilder> GetBuilders(PackageExportContainer container, ProjectBuilderArguments options);
}
