/*
 * Keeps the list of installed packages as a JSON array in the value of one clsDataKonfig entry,
 * which is looked up in the shared cache or added to it on first use. Reads deserialize that
 * value. AddOrUpdatePackage and RemovePackage read the list, change it by package name, serialize
 * it again and pass the new text to the update service. The provider also listens for value
 * changes and compares the new value with a stored snapshot of the previous one. It then raises
 * InstalledPackagesChanged with the added, removed and updated packages, or Errors when either
 * side cannot be parsed. Every member goes through the same lazily created task.
 */
using Newtonsoft.Json;
using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.ReturnValues;


namespace SiMon_Common.Packages.PackageStorage;

public class DatakonfigPackageStorageProvider : IPackageStorageProvider
{
    /// <summary>
    /// Key under which the entry is kept in the cache dictionary; an entry created here also gets
    /// it as its sName and bez.
    /// </summary>
    public const string PackageDataKonfigSName = "xNetPackageManagerConfig";

    private readonly clsCacheBase _Cache;
    private readonly IDatakonfigUpdateService _DatakonfigTransfer;
    private readonly ILogger _Logger;
    /// <summary>
    /// Built by InitialiseConfigDataKonfig on the first access of PackageConfigDK. The default Lazy
    /// mode lets concurrent first callers share one task, so the entry is resolved and subscribed
    /// to only once.
    /// </summary>
    private readonly Lazy<Task<clsDataKonfig>> _InstalledPackageDK;
    /// <summary>
    /// Last value the change handler compared against. It starts as the entry's value at
    /// initialisation and moves forward only after a successful comparison.
    /// </summary>
    private string _CurrentPackageDKValue = string.Empty;

    public DatakonfigPackageStorageProvider(clsCacheBase cache, IDatakonfigUpdateService datakonfigTransfer, ILogger logger) {
        _Cache = cache;
        _DatakonfigTransfer = datakonfigTransfer;
        _Logger = logger;
        _InstalledPackageDK = new Lazy<Task<clsDataKonfig>>(InitialiseConfigDataKonfig);
    }


    public event EventHandler<SiMon_Common.Packages.PackageStorage.PackagesChangedEventArgs> InstalledPackagesChanged = default!;
    public event EventHandler<PackageErrorEventArgs> Errors = default!;

    public Task<clsDataKonfig> PackageConfigDK => _InstalledPackageDK.Value;

    /// <summary>
    /// Awaiting the lazy task here is what subscribes to value changes, so no events are raised
    /// until this or another member has touched PackageConfigDK.
    /// </summary>
    public async Task InitialiseProvider() {
        await PackageConfigDK;
    }

    public async Task<InstalledPackagesResult> GetInstalledPackages() {
        var packages = new List<InstalledPackage>();

        var packageDK = await PackageConfigDK;
        var packageDKContent = packageDK.LastValue;
        // A blank value is read as no packages rather than as an error.
        if (string.IsNullOrWhiteSpace(packageDKContent)) return packages;

        // Text that fails to parse, including the JSON literal null, yields an error result
        // instead of a list.
        if (!TryGetPackageCollection(packageDKContent, out var installedPackages)) return "Error while trying to deserialize package collection".AsError();
        if (installedPackages == null) return packages;

        packages.AddRange(installedPackages);
        return packages;
    }



    public async Task ClearPackageCollection() {
        await UpdateDatakonfig("[]");
    }

    public async Task<InstalledPackageResult> AddOrUpdatePackage(InstalledPackage package) {
        return await ManipulatePackageCollection(package, true);
    }

    public async Task<InstalledPackageResult> RemovePackage(InstalledPackage package) {
        return await ManipulatePackageCollection(package, false);
    }

    private async Task<InstalledPackageResult> ManipulatePackageCollection(InstalledPackage package, bool addOrUpdate = true) {
        var installedPackageResult = await GetInstalledPackages();
        // A read error is passed back unchanged and nothing is written.
        if (!installedPackageResult.TryPickT0(out var installedPackages, out var error)) return error;

        //remove if exists
        var foundPackage = installedPackages.FirstOrDefault(x => x.PackageName?.Equals(package.PackageName) ?? false);
        // Only the first entry with the same name is removed, so any further duplicates stay. A
        // package with a null name never matches and is simply appended.
        if (foundPackage is not null) {
            installedPackages.Remove(foundPackage);
        }

        if (addOrUpdate) {
            //add new / updated package
            installedPackages.Add(package);
        }

        var updatedPackageCollection = string.Empty;
        try {
            updatedPackageCollection = JsonConvert.SerializeObject(installedPackages);
        }
        catch (Exception ex) {
            _Logger.LogError(ex);
            return "Error while trying to deserialize package collection".AsError(ex);
        }

        if (string.IsNullOrWhiteSpace(updatedPackageCollection)) return "Invalid package collection value".AsError();

        await UpdateDatakonfig(updatedPackageCollection);
        // On success the caller gets back the package it passed in, also for a removal.
        return package;
    }

    private async Task UpdateDatakonfig(string value) {
        var datakonfig = await PackageConfigDK;
        await _DatakonfigTransfer.UpdateDatakonfigValue(datakonfig, value);
    }


    internal async Task<clsDataKonfig> InitialiseConfigDataKonfig() {
        // A missing or null cache entry is replaced by a fresh one holding an empty array. The new
        // entry is stored in the dictionary so later lookups find it.
        if (!_Cache.NewDKCacheDictionary.TryGetValue(PackageDataKonfigSName, out var packageDK) || packageDK == null) {
            System.Diagnostics.Trace.TraceInformation("Package datakonfig does not exist, trying to create it");
            packageDK = CreateConfigDataKonfig();
            _Cache.NewDKCacheDictionary[PackageDataKonfigSName] = packageDK;
        }

        _CurrentPackageDKValue = packageDK.LastValue;
        _Cache.xNetPackageManagerConfig = packageDK;

        packageDK.ValueChanged += PackageDK_ValueChanged;
        return packageDK;
    }


    internal static clsDataKonfig CreateConfigDataKonfig() {
        const string SNAME = PackageDataKonfigSName;
        var DefaultPackageCollection = JsonConvert.SerializeObject(new List<InstalledPackage>());

        return new clsDataKonfig {
            sName = SNAME,
            bez = SNAME,
            valuetyp = clsDataKonfig.DataKonfigTyp._String,
            LastValue = DefaultPackageCollection
        };
    }


    /// <summary>
    /// The snapshot is advanced and InstalledPackagesChanged is raised only when both the old and
    /// the new value parse; otherwise Errors gets the parse message.
    /// </summary>
    private async void PackageDK_ValueChanged(object? sender, System.ComponentModel.PropertyChangedEventArgs e) {
        var findChangesResult = await FindChanges();

        if (!findChangesResult.TryPickT0(out var args, out var error)) {
            RaiseErrors(PackageErrorEventArgs.FromError(error));
            return;
        }

        // If parsing failed, the snapshot keeps its old value, so the next change is again
        // compared against the last value that parsed.
        await UpdateLocalDkValueStorage();

        RaiseInstalledPackagesChanged(args.Value);
    }

    private void RaiseInstalledPackagesChanged(PackagesChangedEventArgs args) {
        InstalledPackagesChanged?.Invoke(this, args);
    }

    private void RaiseErrors(PackageErrorEventArgs args) {
        Errors?.Invoke(this, args);
    }

    private async Task<ResultOrError<PackagesChangedEventArgs>> FindChanges() {
        var result = new PackagesChangedEventArgs();
        var dk = await PackageConfigDK;
        var newCollectionValue = dk.LastValue;
        var oldCollectionValue = string.IsNullOrWhiteSpace(_CurrentPackageDKValue) ? "[]" : _CurrentPackageDKValue;

        // A blank snapshot counts as no packages, as in GetInstalledPackages.
        var oldCollectionSuccess = TryGetPackageCollection(oldCollectionValue, out var oldCollection);
        // Both sides are parsed before checking for failure, so the message can tell which one was
        // bad.
        var newCollectionSuccess = TryGetPackageCollection(newCollectionValue, out var newCollection);
        if (!(oldCollectionSuccess && newCollectionSuccess)) {
            var message = BuildSerialisationErrorMessage(oldCollectionSuccess, newCollectionSuccess);
            return message.AsError();
        }

        //added
        var added = FindAddedPackages(oldCollection!, newCollection!);

        //removed
        var removed = FindRemovedPackages(oldCollection!, newCollection!);

        //updated
        var updated = FindUpdatedPackages(oldCollection!, newCollection!);

        // The three Find methods return deferred queries, which run here against the parsed lists.
        result.AddedPackages.AddRange(added);
        result.RemovedPackages.AddRange(removed);
        result.UpdatedPackages.AddRange(updated);
        result.CurrentPackages.AddRange(newCollection!);

        return result.AsSuccess();
    }

    /// <summary>
    /// Packages are matched by name only. For example, old [A,B] and new [B,C] gives added C, and
    /// FindRemovedPackages on the same lists gives A.
    /// </summary>
    private static IEnumerable<InstalledPackage> FindAddedPackages(List<InstalledPackage> oldCollection, List<InstalledPackage> newCollection) {
        var oldCollectionLookup = oldCollection.ToLookup(x => x.PackageName);
        return newCollection.Where(x => !oldCollectionLookup.Contains(x.PackageName));
    }

    private static IEnumerable<InstalledPackage> FindRemovedPackages(List<InstalledPackage> oldCollection, List<InstalledPackage> newCollection) {
        var newCollectionLookup = newCollection.ToLookup(x => x.PackageName);
        return oldCollection.Where(x => !newCollectionLookup.Contains(x.PackageName));
    }

    /// <summary>
    /// Names present on both sides are checked, with null names excluded. For each name, the first
    /// entry with that name in each list is compared, and the new entry is returned when the two
    /// differ.
    /// </summary>
    private static IEnumerable<InstalledPackage> FindUpdatedPackages(List<InstalledPackage> oldCollection, List<InstalledPackage> newCollection) {
        var oldCollectionPackageNameDistinct = oldCollection.Select(x => x.PackageName).Distinct();
        var newCollectionPackageNameDistinct = newCollection.Select(x => x.PackageName).Distinct();

        var intersectCollection = oldCollectionPackageNameDistinct.Intersect(newCollectionPackageNameDistinct)
            .Where(x => x is not null);

        IEnumerable<string?> modifiedPackageNames = intersectCollection
            .Where(packageName => {
                var oldPackage = GetPackage(oldCollection!, packageName);
                var newPackage = GetPackage(newCollection!, packageName);
                return HasPackageChanged(oldPackage, newPackage);
            });


        var result = modifiedPackageNames.Select(x => GetPackage(newCollection!, x!));
        return result;
    }

    /// <summary>
    /// Collapses entries that share a name into one. For example, A 1.0 and A 2.0 keep A 2.0, and
    /// with equal versions the later InstallDate wins. The result is sorted by name, and a null
    /// input gives an empty list.
    /// </summary>
    public async Task<InstalledPackagesResult> CleanInstalledPackageCollection(List<InstalledPackage>? packages) {
        List<InstalledPackage>? resultPackages = new List<InstalledPackage>();
        if (packages == null) return resultPackages;

        var packageGroups = packages.ToLookup(x => x.PackageName);
        foreach (var packageGroup in packageGroups) {
            List<InstalledPackage>? groupPackages = packageGroup.ToList();
            if (groupPackages.Count == 1) {
                resultPackages.Add(groupPackages[0]);
            }
            else {
                var resultPackage = groupPackages
                    .OrderByDescending(x => x.Version)
                    .ThenByDescending(x => x.InstallDate)
                    .First();

                resultPackages.Add(resultPackage);
            }
        }

        await Task.CompletedTask;
        return resultPackages.OrderBy(x => x.PackageName).ToList();
    }

    private async Task UpdateLocalDkValueStorage() {
        var dk = await PackageConfigDK;
        var currentDkValue = dk.LastValue;
        _CurrentPackageDKValue = currentDkValue;
    }

    /// <summary>
    /// On any failure the out list is empty rather than null, and parse exceptions are logged.
    /// </summary>
    private bool TryGetPackageCollection(string collectionContent, out List<InstalledPackage>? installedPackages) {
        installedPackages = new List<InstalledPackage>();

        try {
            var packages = JsonConvert.DeserializeObject<List<InstalledPackage>>(collectionContent);
            if (packages == null) return false;

            installedPackages.AddRange(packages);
        }
        catch (Exception ex) {
            _Logger.LogError(ex);
            return false;
        }

        return installedPackages != null;
    }

    /// <summary>
    /// For example, old parsed and new failed gives "Failed to build collection from: new
    /// collection(s)".
    /// </summary>
    private static string BuildSerialisationErrorMessage(bool oldCollectionSuccess, bool newCollectionSuccess) {
        var errorMessageData = new System.Text.StringBuilder();
        errorMessageData.Append("Failed to build collection from: ");

        if (!oldCollectionSuccess && !newCollectionSuccess) {
            errorMessageData.Append("old and new");
        }
        else if (!oldCollectionSuccess) {
            errorMessageData.Append("old");
        }
        else if (!newCollectionSuccess) {
            errorMessageData.Append("new");
        }

        errorMessageData.Append(" collection(s)");
        return errorMessageData.ToString();
    }

    /// <summary>
    /// First throws when no entry has the name; FindUpdatedPackages only passes names taken from
    /// both lists.
    /// </summary>
    internal static InstalledPackage GetPackage(List<InstalledPackage> packageCollection, string packageName) =>
        packageCollection.First(x => x.PackageName?.Equals(packageName) ?? false);

    /// <summary>
    /// What counts as a change is decided by InstalledPackage.Equals.
    /// </summary>
    internal static bool HasPackageChanged(InstalledPackage package1, InstalledPackage package2) => !package1.Equals(package2);
}
