/*
 * Adapts the base PackageLoader for runs with no user interaction by overriding its error and
 * outcome hooks. Nearly every hook ignores its arguments and the progress reporter and returns an
 * already completed task, so no prompt or report comes from this class. The missing-dependency
 * hook is the exception: it writes the dependencies to the trace listeners as warnings. The
 * constructor only hands the four services to the base class.
 */
using System.Diagnostics;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.Orchestrators;

public class NonInteractivePackageLoader : PackageLoader
{
    public NonInteractivePackageLoader(
        IPackageFileContentLoader contentLoader,
        ICacheUpdateService cacheUpdateService,
        IPackageDependencyChecker dependencyChecker,
        IPackageStorageProvider packageStorage) : base(contentLoader,
        cacheUpdateService, dependencyChecker, packageStorage)
    {
    }

    /// <summary>
    /// The error is dropped here, and nothing is sent through progress.
    /// </summary>
    protected override Task HandleErrorsDuringUpdate(Error<ErrorData> error, IProgress<clsDateString> progress)
    {
        return Task.CompletedTask;
    }

    protected override Task HandleErrorWhenLoadingPackageContent(Error<ErrorData> errorData,
        IProgress<clsDateString> progress)
    {
        return Task.CompletedTask;
    }

    protected override Task HandleErrorWhenLoadingInstalledPackages(Error<ErrorData> errorData,
        IProgress<clsDateString> progress)
    {
        return Task.CompletedTask;
    }

    /// <summary>
    /// Writes a header warning, then one warning for each entry as " - name, reason". An empty list
    /// gives only the header. The progress reporter is not used.
    /// </summary>
    protected override Task HandleMissingDependencies(List<MissingDependency> missingDependencies,
        IProgress<clsDateString> progress)
    {
        Trace.TraceWarning("Missing dependencies: ");
        foreach (var missingDependency in missingDependencies)
        {
            Trace.TraceWarning(" - " + missingDependency.PackageName + ", " + missingDependency.MissingReason);
        }

        return Task.CompletedTask;
    }

    /// <summary>
    /// Nothing is done with the import container here.
    /// </summary>
    protected override Task HandlePackageDowngrade(PackageImportContainer importContainer, IProgress<clsDateString> progress)
    {
        return Task.CompletedTask;
    }

    protected override Task HandleSuccessfulUpdate(CacheUpdateReport report, IProgress<clsDateString> progress)
    {
        return Task.CompletedTask;
    }
}
