/*
 * Installs and uninstalls packages by passing each one through a content loader, conflict and
 * dependency checks against the stored list of installed packages, the cache update service and
 * finally the storage provider. A single package is loaded, checked unless the settings skip
 * checks, written into the cache and then recorded as installed. A batch is first loaded in full,
 * checked as a whole, put into dependency order and then installed one by one, stopping at the
 * first failure. Uninstalling checks the name, presence and dependents, then removes cache content
 * before the stored record. Every public method reports its outcome as a bool, and failures and
 * successes are passed to protected virtual hooks that a subclass can override.
 */
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Packages.CacheUpdate;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.ContentLoader;
using SiMon_Common.Packages.Models;
using SiMon_Common.Packages.PackageStorage;
using SiMon_Common.ReturnValues;
using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.Packages.Orchestrators
{
    /// <summary>
    /// Declared abstract although every hook has a default body, so a concrete subclass only
    /// overrides the hooks it needs to react to.
    /// </summary>
    public abstract class PackageLoader : IPackageLoader
    {
        /// <summary>
        /// Collaborators are injected once and only read afterwards: content loading, cache writes
        /// and removals, dependency questions, and the persisted list of installed packages.
        /// </summary>
        private readonly IPackageFileContentLoader _ContentLoader;
        private readonly ICacheUpdateService _CacheUpdateService;
        private readonly IPackageDependencyChecker _PackageDependencyService;
        private readonly IPackageStorageProvider _PackageStorage;

        protected PackageLoader(IPackageFileContentLoader contentLoader, ICacheUpdateService cacheUpdateService, IPackageDependencyChecker dependencyChecker, IPackageStorageProvider packageStorage)
        {
            _ContentLoader = contentLoader;
            _CacheUpdateService = cacheUpdateService;
            _PackageDependencyService = dependencyChecker;
            _PackageStorage = packageStorage;
        }

        public async Task<bool> LoadPackage(string filePath, IProgress<clsDateString> progress)
        {
            // The result's first case is the parsed container and its second is the error; a load
            // error goes only to the hook and is not reported to progress here.
            PackageContentLoaderResult loadResult = await _ContentLoader.LoadContent(filePath, progress);
            if (!loadResult.TryPickT0(out PackageImportContainer? importContainer, out Error<ErrorData> error))
            {
                await HandleErrorWhenLoadingPackageContent(error, progress);
                return false;
            }

            return await LoadPackage(importContainer, progress);
        }

        public async Task<bool> LoadPackage(PackageImportContainer importContainer, IProgress<clsDateString> progress)
        {
            return await LoadPackage(null, importContainer, progress);
        }

        public async Task<bool> LoadPackage(clsCacheBase? cacheInstance, PackageImportContainer importContainer, IProgress<clsDateString> progress)
        {
            return await LoadPackage(cacheInstance, importContainer, null, progress);
        }

        /// <summary>
        /// Full single-package pipeline that the shorter overloads delegate to, filling in a null
        /// cache instance and null settings.
        /// </summary>
        public async Task<bool> LoadPackage(clsCacheBase? cacheInstance, PackageImportContainer importContainer, PackageLoaderSettings? settings, IProgress<clsDateString> progress)
        {
            // A null settings argument falls back to the shared default instance, so callers never
            // need to build one.
            settings ??= PackageLoaderSettings.Default;
            // With SkipChecks set, same-name, downgrade and missing-dependency checks are all
            // bypassed and the cache update runs directly.
            if (!settings.SkipChecks)
            {
                OneOf<NoProblems, Problem> conflicts = await PackageHasConflicts(importContainer, progress);
                if (!conflicts.TryPickT0(out NoProblems noProblems, out Problem _))
                    return false;

                // For a single package this list can hold only the container being loaded, which
                // happens when it would downgrade an installed package. Unlike the batch path,
                // this refuses the install and returns false.
                if (noProblems.NoProblemIfSkipped.Count != 0)
                {
                    foreach (PackageImportContainer skipContainer in noProblems.NoProblemIfSkipped)
                    {
                        progress.Report("Skipping package " + skipContainer.PackageName);
                    }

                    return false;
                }
            }

            // Captured before the cache update so the same description is later stored as the
            // installed record.
            clsPaketBeschreibung packageInfo = importContainer.PackageInfo;
            CacheUpdateSettings cacheUpdateSettings = new()
            {
                PackageInfo = importContainer.PackageInfo,
                Progress = progress,
                CacheInstance = cacheInstance,
            };

            // The cache is updated before the package is recorded, so a failed cache update leaves
            // no installed record behind.
            CacheUpdateResults updateResult = await _CacheUpdateService.UpdateCache(importContainer, cacheUpdateSettings);
            if (!updateResult.TryPickT0(out Success<CacheUpdateReport> updateSuccess, out Error<ErrorData> error))
            {
                await HandleErrorsDuringUpdate(error, progress);
                return false;
            }

            InstalledPackageResult addedPackageResult = await AddInstalledPackage(packageInfo);
            if (!addedPackageResult.TryPickT0(out InstalledPackage? installedPackage, out error))
            {
                await HandleErrorsWhenAddingPackage(error, progress);
                return false;
            }

            // Success hooks run only after both the cache update and the storage write succeeded,
            // install hook first and update hook second.
            CacheUpdateReport updateReport = updateSuccess.Value;
            await HandleSuccessfulPackageInstall(installedPackage, progress);
            await HandleSuccessfulUpdate(updateReport, progress);
            return true;
        }

        public async Task<bool> LoadPackages(IEnumerable<string> filePaths, IProgress<clsDateString> progress)
        {
            return await LoadPackages(null, filePaths, progress);
        }

        public async Task<bool> LoadPackages(clsCacheBase? cacheInstance, IEnumerable<string> filePaths, IProgress<clsDateString> progress)
        {
            // Keyed by file path, so a path listed twice is loaded twice but kept once, the later
            // result replacing the earlier.
            Dictionary<string, PackageContentLoaderResult> loadedPackages = [];
            foreach (string? filePath in filePaths)
            {
                // Every file is loaded before any result is inspected, so one bad file still
                // causes all the others to be read.
                PackageContentLoaderResult loadResult = await _ContentLoader.LoadContent(filePath, progress);
                loadedPackages[filePath] = loadResult;
            }

            // Any load error aborts the whole batch before checks or cache changes. Only the first
            // failed entry found while enumerating reaches the hook.
            bool anyError = loadedPackages.Any(x => x.Value.IsT1);
            if (anyError)
            {
                KeyValuePair<string, PackageContentLoaderResult> firstError = loadedPackages.First(x => x.Value.IsT1);
                await HandleErrorWhenLoadingPackageContent(firstError.Value.AsT1, progress);
                return false;
            }

            // AsT0 cannot fail here because the error check above guarantees every stored result
            // holds a container.
            List<PackageImportContainer> importContainers = [.. loadedPackages.Values.Select(x => x.AsT0)];
            return await LoadPackages(cacheInstance, importContainers, progress);
        }

        public async Task<bool> LoadPackages(clsCacheBase? cacheInstance, IEnumerable<PackageExtraction> extractedPackages, IProgress<clsDateString> progress)
        {
            Dictionary<string, PackageContentLoaderResult> loadedPackages = [];
            foreach (PackageExtraction extractedPackage in extractedPackages)
            {
                // Keyed by the package name from the extraction, using the dictionary's default
                // case-sensitive comparer, so two extractions with identical names leave only the
                // later one.
                string packageName = extractedPackage.PackageInfo.PaketName;
                PackageContentLoaderResult loadResult = await _ContentLoader.LoadContentFromExtraction(extractedPackage, progress);
                loadedPackages[packageName] = loadResult;
            }

            bool anyError = loadedPackages.Any(x => x.Value.IsT1);
            if (anyError)
            {
                KeyValuePair<string, PackageContentLoaderResult> firstError = loadedPackages.First(x => x.Value.IsT1);
                await HandleErrorWhenLoadingPackageContent(firstError.Value.AsT1, progress);
                return false;
            }

            List<PackageImportContainer> importContainers = [.. loadedPackages.Values.Select(x => x.AsT0)];
            return await LoadPackages(cacheInstance, importContainers, progress);
        }

        public async Task<bool> LoadPackages(List<PackageImportContainer> importContainers, IProgress<clsDateString> progress)
        {
            return await LoadPackages(null, importContainers, progress);
        }

        /// <summary>
        /// Batch pipeline: conflict check, skip reporting, dependency ordering, then one cache
        /// update and storage write per package.
        /// </summary>
        public async Task<bool> LoadPackages(clsCacheBase? cacheInstance, List<PackageImportContainer> importContainers, IProgress<clsDateString> progress)
        {
            OneOf<NoProblems, Problem> conflicts = await PackagesHaveConflicts(importContainers, progress);
            if (!conflicts.TryPickT0(out NoProblems noProblems, out Problem _))
                return false;

            // Unlike the single path, skipped containers do not stop the batch. For example, three
            // packages with one downgrade are reported as one skip and the other two are imported.
            if (noProblems.NoProblemIfSkipped.Count != 0)
            {
                foreach (PackageImportContainer skipContainer in noProblems.NoProblemIfSkipped)
                {
                    progress.Report("Skipping package " + skipContainer.PackageName);
                }
            }

            // Only containers classified as free of problems are imported. If every container was
            // skipped, the list is empty, the loop does nothing and the method returns true.
            List<PackageImportContainer> containersToImport = noProblems.NoProblem;

            // The installed list is read again here and passed to the dependency checker so it can
            // order the imports relative to what is already installed.
            InstalledPackagesResult installedPackageResult = await _PackageStorage.GetInstalledPackages();
            if (!installedPackageResult.TryPickT0(out List<InstalledPackage> installedPackages, out Error<ErrorData> error))
            {
                await HandleErrorWhenLoadingInstalledPackages(error, progress);
                return false;
            }

            // The dependency checker decides the import order; the loop below relies on it to
            // install dependencies before the packages that need them.
            List<PackageImportContainer> containerInCorrectOrder = _PackageDependencyService.BringIntoCorrectOrder(installedPackages, containersToImport, progress);

            List<InstalledPackage> packagesThatHaveBeenInstalled = [];
            List<CacheUpdateReport> updateReports = [];
            // Packages are processed strictly in order. A failure returns at once, so packages
            // handled earlier in the loop stay in the cache and in storage, while none of the
            // batch success hooks run.
            foreach (PackageImportContainer? importContainer in containerInCorrectOrder)
            {
                clsPaketBeschreibung packageInfo = importContainer.PackageInfo;
                CacheUpdateSettings cacheUpdateSettings = new()
                {
                    PackageInfo = importContainer.PackageInfo,
                    Progress = progress,
                    CacheInstance = cacheInstance,
                };

                CacheUpdateResults updateResult = await _CacheUpdateService.UpdateCache(importContainer, cacheUpdateSettings);
                if (!updateResult.TryPickT0(out Success<CacheUpdateReport> updateSuccess, out error))
                {
                    await HandleErrorsDuringUpdate(error, progress);
                    return false;
                }

                InstalledPackageResult addedPackageResult = await AddInstalledPackage(packageInfo);
                if (!addedPackageResult.TryPickT0(out InstalledPackage? installedPackage, out error))
                {
                    await HandleErrorsWhenAddingPackage(error, progress);
                    return false;
                }

                CacheUpdateReport updateReport = updateSuccess.Value;
                packagesThatHaveBeenInstalled.Add(installedPackage);
                updateReports.Add(updateReport);
            }

            // Success hooks run only once the whole batch succeeded; the default implementations
            // forward each item to the single-item hooks.
            await HandleSuccessfulPackagesInstall(packagesThatHaveBeenInstalled, progress);
            await HandleSuccessfulUpdates(updateReports, progress);
            return true;
        }

        public async Task<bool> UnloadPackage(InstalledPackage package, IProgress<clsDateString> progress)
        {
            string packageName = package.PackageName;
            // A blank name cannot be matched against stored packages, so the call is rejected
            // before storage is touched.
            if (string.IsNullOrWhiteSpace(packageName))
            {
                progress.Report("Package name was not set", MessagePriority.Error);
                return false;
            }

            progress.Report("Trying to uninstall package " + packageName);

            InstalledPackagesResult installedPackageResult = await _PackageStorage.GetInstalledPackages();
            if (!installedPackageResult.TryPickT0(out List<InstalledPackage> installedPackages, out Error<ErrorData> error))
            {
                await HandleErrorWhenLoadingInstalledPackages(error, progress);
                return false;
            }

            // With nothing installed, the method returns false without a message or a hook call.
            if (installedPackages.Count == 0)
                return false;

            // Each guard reports through progress and its own hook, so here a false result only
            // needs to end the method.
            bool packageIsInstalled = await CheckIfPackageIsInstalled(installedPackages, package, progress);
            if (!packageIsInstalled)
                return false;

            bool packageHasDependencies = await PackageHasDependencies(installedPackages, package, progress);
            if (packageHasDependencies)
                return false;

            // Cache content is removed before the stored record, so a failed removal leaves the
            // package still listed as installed.
            CacheRemoveResults cacheRemoveResult = await RemoveCacheContent(package, progress);
            if (!cacheRemoveResult.TryPickT0(out Success<CacheRemoveReport> removeSuccess, out error))
            {
                await HandleErrorDuringPackageContentRemoval(package, error, progress);
                return false;
            }

            InstalledPackageResult removePackageResult = await _PackageStorage.RemovePackage(package);
            // The removed package returned by storage is discarded; only success or failure
            // matters here.
            if (!removePackageResult.TryPickT0(out InstalledPackage? _, out error))
            {
                await HandleErrorsWhenRemovingPackage(error, progress);
                return false;
            }

            progress.Report("Removed package " + packageName);

            CacheRemoveReport removeReport = removeSuccess.Value;
            await HandlePackageHasBeenUninstalled(package, progress);
            // Resolves to the HandleSuccessfulUpdate overload that takes a CacheRemoveReport, not
            // the one for install reports.
            await HandleSuccessfulUpdate(removeReport, progress);
            return true;
        }

        private async Task<bool> CheckIfPackageIsInstalled(List<InstalledPackage> packages, InstalledPackage package, IProgress<clsDateString> progress)
        {
            // Matching uses InstalledPackage.Equals, not the case-insensitive name comparison used
            // for installs, so the result depends on that type's equality.
            InstalledPackage? installedPackage = packages.FirstOrDefault(x => x.Equals(package));
            if (installedPackage is null)
            {
                progress.Report("Package not installed", MessagePriority.Warning);
                await HandlePackageNotInstalled(package, progress);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns true when another installed package depends on this one, which blocks the
        /// uninstall.
        /// </summary>
        private async Task<bool> PackageHasDependencies(List<InstalledPackage> packages, InstalledPackage package, IProgress<clsDateString> progress)
        {
            List<InstalledPackage> dependentPackages = _PackageDependencyService.FindDependentPackages(packages, package);
            if (dependentPackages.Count == 0)
                return false;

            // Builds a list such as "A (1.0), B (2.1)" from each dependent's name and version.
            string packageDependencies = string.Join(", ", dependentPackages.Select(x => $"{x.PackageName} ({x.Version})"));
            progress.Report("Found some dependent packages when trying to unload package " + package.PackageName + ": " + packageDependencies, MessagePriority.Warning);

            progress.Report("Please uninstall those packages first before attempting to uninstall the current package", MessagePriority.Warning);
            await HandleUnloadingPackageHasDependencies(package, dependentPackages, progress);
            return true;
        }

        /// <summary>
        /// Removal needs the stored install description. Without one, an error result is returned
        /// without calling the cache service.
        /// </summary>
        private async Task<CacheRemoveResults> RemoveCacheContent(InstalledPackage package, IProgress<clsDateString> progress)
        {
            clsPaketBeschreibung? packageInfo = package.InstallInfo;
            if (packageInfo is null)
            {
                string errorMessage = "Could not retrieve installation information";
                progress.Report(errorMessage, MessagePriority.Error);
                return errorMessage.AsError();
            }

            // Unlike installs, CacheInstance is left unset here, so removal never targets a
            // caller-supplied cache instance.
            CacheUpdateSettings settings = new() { PackageInfo = packageInfo, Progress = progress };
            return await _CacheUpdateService.RemoveFromCache(packageInfo, settings);
        }

        /// <summary>
        /// Same-name classification comes first, and the missing-dependency check follows and still
        /// runs for a container already marked to be skipped.
        /// </summary>
        private async Task<OneOf<NoProblems, Problem>> PackageHasConflicts(PackageImportContainer importContainer, IProgress<clsDateString> progress)
        {
            NoProblems noProblems = new();
            InstalledPackagesResult installedPackageResult = await _PackageStorage.GetInstalledPackages();
            if (!installedPackageResult.TryPickT0(out List<InstalledPackage> installedPackages, out Error<ErrorData> error))
            {
                await HandleErrorWhenLoadingInstalledPackages(error, progress);
                return new Problem();
            }

            // Three outcomes: install normally, skip as a downgrade, or stop the whole load.
            OneOf<NoProblem, NoProblemIfSkipped, Problem> installedPackageIsProblem = await InstalledPackageIsProblem(installedPackages, importContainer, progress);
            if (installedPackageIsProblem.IsT0)
            {
                noProblems.NoProblem.Add(importContainer);
            }
            else if (installedPackageIsProblem.IsT1)
            {
                noProblems.NoProblemIfSkipped.Add(importContainer);
            }
            else
            {
                return new Problem();
            }

            // The first result case carries the missing dependencies; any of them turns the whole
            // check into a Problem.
            PackageDependencyResult dependencyCheck = _PackageDependencyService.CheckForMissingDependencies(installedPackages, importContainer, progress);
            if (dependencyCheck.TryPickT0(out List<MissingDependency>? missingDependencies, out NoMissingDependencies _))
            {
                progress.Report("Found missing dependencies. Finishing loading the package.", MessagePriority.Warning);
                await HandleMissingDependencies(missingDependencies, progress);
                return new Problem();
            }

            return noProblems;
        }

        private async Task<OneOf<NoProblems, Problem>> PackagesHaveConflicts(List<PackageImportContainer> importContainers, IProgress<clsDateString> progress)
        {
            // Classifies every container into the two buckets of NoProblems; a single Problem
            // aborts the entire batch.
            NoProblems noProblems = new();
            InstalledPackagesResult installedPackageResult = await _PackageStorage.GetInstalledPackages();
            if (!installedPackageResult.TryPickT0(out List<InstalledPackage> installedPackages, out Error<ErrorData> error))
            {
                await HandleErrorWhenLoadingInstalledPackages(error, progress);
                return new Problem();
            }

            foreach (PackageImportContainer? importContainer in importContainers)
            {
                OneOf<NoProblem, NoProblemIfSkipped, Problem> installedPackageIsProblem = await InstalledPackageIsProblem(installedPackages, importContainer, progress);
                if (installedPackageIsProblem.IsT0)
                {
                    noProblems.NoProblem.Add(importContainer);
                }
                else if (installedPackageIsProblem.IsT1)
                {
                    noProblems.NoProblemIfSkipped.Add(importContainer);
                }
                else
                    return new Problem();
            }

            // Missing dependencies are checked against the whole batch, so a package may depend on
            // another package in the same batch, including one marked to be skipped.
            PackageDependencyResult dependencyCheck = _PackageDependencyService.CheckForMissingDependencies(installedPackages, importContainers, progress);
            if (dependencyCheck.TryPickT0(out List<MissingDependency>? missingDependencies, out NoMissingDependencies _))
            {
                progress.Report("Found missing dependencies. Finishing loading the package.", MessagePriority.Warning);
                await HandleMissingDependencies(missingDependencies, progress);
                return new Problem();
            }

            return noProblems;
        }

        /// <summary>
        /// If no package with the same name is installed, the container is free to install. If one
        /// is, its stored description must be readable, and a downgrade is marked to be skipped
        /// instead of failing.
        /// </summary>
        private async Task<OneOf<NoProblem, NoProblemIfSkipped, Problem>> InstalledPackageIsProblem(List<InstalledPackage> installedPackages, PackageImportContainer importContainer, IProgress<clsDateString> progress)
        {
            string packageName = importContainer.PackageName;
            if (!TryGetInstalledPackageWithSameName(installedPackages, packageName, out InstalledPackage? foundPackage))
                return new NoProblem();

            clsPaketBeschreibung? packageInfo = foundPackage.InstallInfo;
            if (packageInfo is null)
            {
                progress.Report("A package with the same name is already installed, but its information could not be read", MessagePriority.Error);
                await HandlePackageWithSameNameAndInvalidInfoInstalled(importContainer, progress);
                return new Problem();
            }

            // The checker receives the whole installed list and the incoming description and
            // decides on its own whether the version is lower; an equal or higher version falls
            // through to NoProblem.
            bool isPackageADowngrade = _PackageDependencyService.IsPackageDowngrade(installedPackages, importContainer.PackageInfo, progress);
            if (isPackageADowngrade)
            {
                progress.Report("Found a installed package with the same name that would result in a downgrade. Cannot load the package.", MessagePriority.Warning);
                await HandlePackageDowngrade(importContainer, progress);
                // Reported as a warning and routed through the downgrade hook, but classified as
                // skippable so a batch can continue.
                return new NoProblemIfSkipped();
            }

            return new NoProblem();
        }

        /// <summary>
        /// A blank name always yields false with a null out value. Otherwise the first installed
        /// package whose name matches ignoring case is returned, so "Core" finds "core".
        /// </summary>
        internal bool TryGetInstalledPackageWithSameName(List<InstalledPackage> installedPackages, string packageName, [NotNullWhen(true)] out InstalledPackage? installedPackage)
        {
            installedPackage = null;
            if (string.IsNullOrWhiteSpace(packageName))
                return false;

            installedPackage = installedPackages.Find(x => string.Equals(x.PackageName, packageName, StringComparison.OrdinalIgnoreCase));
            return installedPackage is not null;
        }

        private async Task<InstalledPackageResult> AddInstalledPackage(clsPaketBeschreibung packageInfo)
        {
            // The version string is parsed with Version.Parse, which throws on text like "abc" or
            // an empty string; that exception escapes the LoadPackage and LoadPackages methods
            // instead of becoming an error result. InstallDate uses local time.
            InstalledPackage package = new()
            {
                PackageName = packageInfo.PaketName,
                InstallDate = DateTime.Now,
                Version = Version.Parse(packageInfo.Version),
                InstallInfo = packageInfo,
            };

            return await _PackageStorage.AddOrUpdatePackage(package);
        }

        /// <summary>
        /// Default hook bodies do nothing. They are awaited at the point of failure or success, so
        /// an override runs before the public method returns its bool.
        /// </summary>
        protected virtual async Task HandleErrorWhenLoadingPackageContent(Error<ErrorData> errorData, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Called from both conflict checks, the batch install and uninstall whenever the storage
        /// provider cannot list installed packages.
        /// </summary>
        protected virtual async Task HandleErrorWhenLoadingInstalledPackages(Error<ErrorData> errorData, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Called for a downgrade before the caller decides whether to refuse a single package or
        /// skip it within a batch.
        /// </summary>
        protected virtual async Task HandlePackageDowngrade(PackageImportContainer importContainer, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Called when a same-name package is installed but its stored description is missing,
        /// which stops the load.
        /// </summary>
        protected virtual async Task HandlePackageWithSameNameAndInvalidInfoInstalled(PackageImportContainer importContainer, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Result of a successful conflict check: containers to import and containers that would be
        /// downgrades and are to be skipped.
        /// </summary>
        private class NoProblems
        {
            public List<PackageImportContainer> NoProblem { get; } = [];
            public List<PackageImportContainer> NoProblemIfSkipped { get; } = [];
        }

        /// <summary>
        /// Data-free marker types used only as OneOf cases so each outcome can be told apart by its
        /// case index.
        /// </summary>
        private readonly struct NoProblem
        {
        }

        private readonly struct NoProblemIfSkipped
        {
        }

        private readonly struct Problem
        {
        }

        /// <summary>
        /// Called after the warning is reported and before the conflict check returns Problem.
        /// </summary>
        protected virtual async Task HandleMissingDependencies(List<MissingDependency> missingDependencies, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Called when the cache service fails for a package; in a batch this ends the loop at that
        /// package.
        /// </summary>
        protected virtual async Task HandleErrorsDuringUpdate(Error<ErrorData> error, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Called when the cache was updated but storage refused the installed record.
        /// </summary>
        protected virtual async Task HandleErrorsWhenAddingPackage(Error<ErrorData> error, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Called when cache content was removed but storage failed to remove the record.
        /// </summary>
        protected virtual async Task HandleErrorsWhenRemovingPackage(Error<ErrorData> error, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Called when the cache service fails to remove content or the package has no stored
        /// install description.
        /// </summary>
        protected virtual async Task HandleErrorDuringPackageContentRemoval(InstalledPackage uninstalledPackage, Error<ErrorData> error, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Called after the warning when the package to uninstall is not in the stored list.
        /// </summary>
        protected virtual async Task HandlePackageNotInstalled(InstalledPackage package, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Receives the package to uninstall together with every dependent found, after both
        /// warnings are reported.
        /// </summary>
        protected virtual async Task HandleUnloadingPackageHasDependencies(InstalledPackage packageToUnload, List<InstalledPackage> dependentPackages, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Called after storage removal succeeded and before the removal report hook.
        /// </summary>
        protected virtual async Task HandlePackageHasBeenUninstalled(InstalledPackage uninstalledPackage, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Called directly by the single-package path and once per package by the default batch
        /// hook below.
        /// </summary>
        protected virtual async Task HandleSuccessfulPackageInstall(InstalledPackage installedPackage, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Forwards each package in install order; overriding it without calling the base stops the
        /// per-package hook from running for batches.
        /// </summary>
        protected virtual async Task HandleSuccessfulPackagesInstall(IEnumerable<InstalledPackage> installedPackages, IProgress<clsDateString> progress)
        {
            foreach (InstalledPackage installedPackage in installedPackages)
            {
                await HandleSuccessfulPackageInstall(installedPackage, progress);
            }
        }

        protected virtual async Task HandleSuccessfulUpdate(CacheUpdateReport report, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }

        /// <summary>
        /// Forwards each report in install order to the single-report hook, so overriding only that
        /// hook covers both paths.
        /// </summary>
        protected virtual async Task HandleSuccessfulUpdates(IEnumerable<CacheUpdateReport> reports, IProgress<clsDateString> progress)
        {
            foreach (CacheUpdateReport report in reports)
            {
                await HandleSuccessfulUpdate(report, progress);
            }
        }

        /// <summary>
        /// Receives the cache removal report at the end of a successful uninstall.
        /// </summary>
        protected virtual async Task HandleSuccessfulUpdate(CacheRemoveReport report, IProgress<clsDateString> progress)
        {
            await Task.CompletedTask;
        }
    }
}
