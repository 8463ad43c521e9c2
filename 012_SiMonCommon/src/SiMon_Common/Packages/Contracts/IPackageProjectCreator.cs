/*
 * Declares one asynchronous operation that turns a package export container plus builder arguments
 * into creator results.
 */
using System.Threading.Tasks;
using SiMon_Common.Packages.FileBuilder;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.Services;

namespace SiMon_Common.Packages.Contracts;

public interface IPackageProjectCreator
{
    Task<PackageCreatorResults> Create(PackageExportContainer packageData, ProjectBuilderArguments options);
}
