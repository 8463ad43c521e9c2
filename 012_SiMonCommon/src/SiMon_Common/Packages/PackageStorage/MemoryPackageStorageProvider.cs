/*
 * Keeps installed packages in a list in memory and tells subscribers about each add, update or
 * removal. AddOrUpdatePackage and RemovePackage both go through ManipulatePackageCollection. It
 * copies the list, edits it by package name, then has FindChanges compare the copy with the edited
 * list and raises InstalledPackagesChanged with the result. Nothing is persisted, so the store
 * starts empty and InitialiseProvider has no work. CleanInstalledPackageCollection works only on
 * the list it is given.
 */
using OneOf;
using OneOf.Types;

using SiMon_Classes;

using SiMon_Common.Extensions;
using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.PackageStorage;

public class MemoryPackageStorageProvider : IPackageStorageProvider
{
	/// <summary>
	/// The one store every member reads and edits. The list itself does not enforce one entry per
	/// name.
	/// </summary>
	private readonly List<InstalledPackage> _InstalledPackages = new List<InstalledPackage>();
	private readonly IExtendedLogger _Logger;

	public MemoryPackageStorageProvider(IExtendedLogger logger)
	{
		_Logger = logger;
	}

	public event EventHandler<PackagesChangedEventArgs>? InstalledPackagesChanged;
	public event EventHandler<PackageErrorEventArgs>? Errors;

	public async Task InitialiseProvider()
	{
		await Task.CompletedTask;
	}

	public async Task<InstalledPackagesResult> GetInstalledPackages()
	{
		await Task.CompletedTask;
		return _InstalledPackages;
	}

	/// <summary>
	/// Raises no InstalledPackagesChanged, so subscribers keep the last CurrentPackages they
	/// received.
	/// </summary>
	public async Task ClearPackageCollection()
	{
		_InstalledPackages.Clear();
		await Task.CompletedTask;
	}

	public async Task<InstalledPackageResult> AddOrUpdatePackage(InstalledPackage package)
	{
		return await ManipulatePackageCollection(package);
	}

	public async Task<InstalledPackageResult> RemovePackage(InstalledPackage package)
	{
		return await ManipulatePackageCollection(package, false);
	}

	/// <summary>
	/// Returns the passed package on success even when no entry matched. Removing a name that is
	/// not stored still raises a change event, with empty Added, Removed and Updated lists.
	/// </summary>
	private async Task<InstalledPackageResult> ManipulatePackageCollection(InstalledPackage package, bool addOrUpdate = true)
	{
		// Snapshot of the old state for the comparison; installedPackages below is the live store
		// itself.
		var installedPackagesBefore = _InstalledPackages.ToList();
		var installedPackages = _InstalledPackages;
		// Only the first match is removed. A null PackageName never matches, so such packages are
		// simply appended.
		var foundPackage = installedPackages.FirstOrDefault(x => x.PackageName?.Equals(package.PackageName) ?? false);
		if (foundPackage is not null)
		{
			installedPackages.Remove(foundPackage);
		}

		if (addOrUpdate is true)
		{
			// A replaced package moves to the end, e.g. [A, B] updated with a new A becomes [B,
			// A].
			installedPackages.Add(package);
		}

		var findChangesResult = await FindChanges(installedPackagesBefore, installedPackages);

		if (findChangesResult.TryPickT0(out Success<PackagesChangedEventArgs> args, out Error<ErrorData> error))
		{
			RaiseInstalledPackagesChanged(args.Value);
		}
		else
		{
			_Logger.LogInfo("Some errors occured: " + error.ToDialogString(true));
			RaiseErrors(PackageErrorEventArgs.FromError(error));
			return error;
		}

		return package;
	}

	private void RaiseInstalledPackagesChanged(PackagesChangedEventArgs args)
	{
		InstalledPackagesChanged?.Invoke(this, args);
	}

	private void RaiseErrors(PackageErrorEventArgs args)
	{
		Errors?.Invoke(this, args);
	}

	/// <summary>
	/// AddRange forces the lazy Find* queries at once, while newCollection, the live store, is
	/// still in the state being described.
	/// </summary>
	private async Task<ResultOrError<PackagesChangedEventArgs>> FindChanges(List<InstalledPackage> oldCollection, List<InstalledPackage> newCollection)
	{
		var result = new PackagesChangedEventArgs();

		var added = FindAddedPackages(oldCollection, newCollection);
		var removed = FindRemovedPackages(oldCollection, newCollection);
		var updated = FindUpdatedPackages(oldCollection, newCollection);

		result.AddedPackages.AddRange(added);
		result.RemovedPackages.AddRange(removed);
		result.UpdatedPackages.AddRange(updated);
		result.CurrentPackages.AddRange(newCollection);

		return result.AsSuccess();
	}

	private static IEnumerable<InstalledPackage> FindAddedPackages(List<InstalledPackage> oldCollection, List<InstalledPackage> newCollection)
	{
		var oldCollectionLookup = oldCollection.ToLookup(x => x.PackageName);
		return newCollection.Where(x => !oldCollectionLookup.Contains(x.PackageName));
	}

	private static IEnumerable<InstalledPackage> FindRemovedPackages(List<InstalledPackage> oldCollection, List<InstalledPackage> newCollection)
	{
		var newCollectionLookup = newCollection.ToLookup(x => x.PackageName);
		return oldCollection.Where(x => !newCollectionLookup.Contains(x.PackageName));
	}

	/// <summary>
	/// Names present in both lists whose first entries differ by InstalledPackage.Equals; the new
	/// entry is returned. Example: old [A v1], new [A v2] gives [A v2].
	/// </summary>
	private static IEnumerable<InstalledPackage> FindUpdatedPackages(List<InstalledPackage> oldCollection, List<InstalledPackage> newCollection)
	{
		var packageNames1 = oldCollection.Select(x => x.PackageName).Distinct();
		var packageNames2 = newCollection.Select(x => x.PackageName).Distinct();
		var intersectedPackageNames = packageNames1.Intersect(packageNames2).Where(x => x is not null);

		bool areDifferent(string packageName)
		{
			InstalledPackage findPackageInCollection(List<InstalledPackage> packageCollection)
			{
				return packageCollection.First(x => x.PackageName?.Equals(packageName) ?? false);
			}

			var oldPackage = findPackageInCollection(oldCollection);
			var newPackage = findPackageInCollection(newCollection);

			return IsDifferent(oldPackage, newPackage);
		}

		static bool IsDifferent(InstalledPackage package1, InstalledPackage package2)
		{
			return !package1.Equals(package2);
		}

		var updatedPackageNames = intersectedPackageNames.Where(x => areDifferent(x));

		return updatedPackageNames.Select(x => newCollection.First(y => y.PackageName?.Equals(x) ?? false));
	}

	/// <summary>
	/// Keeps one package per name: highest Version, then latest InstallDate on a tie, sorted by
	/// name. Example: A 1.0, A 2.0 and B 1.0 give [A 2.0, B 1.0]. A null argument gives an empty
	/// list.
	/// </summary>
	public async Task<InstalledPackagesResult> CleanInstalledPackageCollection(List<InstalledPackage> packages)
	{
		var resultPackages = new List<InstalledPackage>();

		if (packages is null)
			return resultPackages;

		var packageGroups = packages.ToLookup(x => x.PackageName);

		foreach (var packageGroup in packageGroups)
		{
			var groupPackages = packageGroup.ToList();
			if (groupPackages.Count == 1)
			{
				resultPackages.Add(groupPackages[0]);
			}
			else
			{
				var resultPackage = groupPackages.OrderByDescending(x => x.Version).ThenByDescending(x => x.InstallDate).First();
				resultPackages.Add(resultPackage);
			}
		}

		await Task.CompletedTask;
		return resultPackages.OrderBy(x => x.PackageName).ToList();
	}
}
