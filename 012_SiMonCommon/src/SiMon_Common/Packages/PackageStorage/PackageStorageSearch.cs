/*
 * Finds which installed package supplies a named entry such as a macro, schema, image or markdown
 * file. Each search fetches the current packages from the provider and passes on its error if that
 * fetch fails. It then builds a fresh dictionary mapping each entry's sname to a
 * FoundPackageResult with that package and content type. Single searches return NotFound on a
 * miss; plural ones skip misses, and overloads taking a PackageContentType index only that kind.
 */
using OneOf.Types;

using SiMon_Classes;

using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.ReturnValues;
using SiMon_Common.Packages.Enums;

namespace SiMon_Common.Packages.PackageStorage;

public class PackageStorageSearch : IPackageStorageSearch
{
	private readonly IPackageStorageProvider _StorageProvider;

	public PackageStorageSearch(IPackageStorageProvider storageProvider)
	{
		_StorageProvider = storageProvider;
	}

	public async Task<PackageStorageSearchResult> SearchPackagesForIdentifier(string identifier)
	{
		var installedPackages = await _StorageProvider.GetInstalledPackages();

		if (installedPackages.TryPickT0(out List<InstalledPackage> packages, out var error) is not true)
			return error;

		var identifiers = await GetIdentifiers(packages);

		if (identifiers.TryGetValue(identifier, out var packageResult) is false)
			return new NotFound();

		return packageResult;
	}

	public async Task<PackageStorageSearchResult> SearchPackagesForIdentifier(string identifier, PackageContentType contentType)
	{
		var installedPackages = await _StorageProvider.GetInstalledPackages();

		if (installedPackages.TryPickT0(out List<InstalledPackage> packages, out var error) is not true)
			return error;

		var identifiers = await GetIdentifiers(packages, contentType);

		if (identifiers.TryGetValue(identifier, out var packageResult) is false)
			return new NotFound();

		return packageResult;
	}

	/// <summary>
	/// Results follow the order of the given identifiers, and a repeated identifier yields the same
	/// result twice.
	/// </summary>
	public async Task<PackageStorageSearchResults> SearchPackagesForIdentifiers(IEnumerable<string> identifiers)
	{
		var installedPackages = await _StorageProvider.GetInstalledPackages();

		if (installedPackages.TryPickT0(out List<InstalledPackage> packages, out var error) is not true)
			return error;

		var identifiersAndPackages = await GetIdentifiers(packages);

		var foundResults = new List<FoundPackageResult>();
		foreach (var identifier in identifiers)
		{
			if (identifiersAndPackages.TryGetValue(identifier, out var packageResult) is false)
			{
				continue;
			}

			foundResults.Add(packageResult);
		}

		return foundResults;
	}

	public async Task<PackageStorageSearchResults> SearchPackagesForIdentifiers(IEnumerable<string> identifiers, PackageContentType contentType)
	{
		var installedPackages = await _StorageProvider.GetInstalledPackages();

		if (installedPackages.TryPickT0(out List<InstalledPackage> packages, out var error) is not true)
			return error;

		var identifiersAndPackages = await GetIdentifiers(packages, contentType);

		var foundResults = new List<FoundPackageResult>();
		foreach (var identifier in identifiers)
		{
			if (identifiersAndPackages.TryGetValue(identifier, out var packageResult) is false)
			{
				continue;
			}

			foundResults.Add(packageResult);
		}

		return foundResults;
	}

	/// <summary>
	/// Packages are read in provider order and AddIdentifiers keeps the first claim, so if two
	/// packages share an identifier the earlier package wins.
	/// </summary>
	private static async Task<Dictionary<string, FoundPackageResult>> GetIdentifiers(List<InstalledPackage> packages)
	{
		var result = new Dictionary<string, FoundPackageResult>();

		if (packages.Count == 0)
			return result;

		foreach (var package in packages)
		{
			var identifiers = GetIdentifiers(package);

			AddIdentifiers(result, package, identifiers);
		}

		await Task.CompletedTask;
		return result;
	}

	/// <summary>
	/// Value equality of this record lets Distinct drop only pairs that match in both name and
	/// type.
	/// </summary>
	public record IdentifierAndContentType(string Identifier, PackageContentType ContentType);

	/// <summary>
	/// The fixed order, Macro first and MarkdownFile last, decides which kind is recorded when one
	/// package uses the same name for two kinds.
	/// </summary>
	private static IEnumerable<IdentifierAndContentType> GetIdentifiers(InstalledPackage package)
	{
		var installInfo = package.InstallInfo;

		if (installInfo is null)
			return Array.Empty<IdentifierAndContentType>();

		var result = Enumerable.Empty<IdentifierAndContentType>();
		result = result.Concat(GetIdentifiers(package, PackageContentType.Macro));
		result = result.Concat(GetIdentifiers(package, PackageContentType.MacroTemplate));
		result = result.Concat(GetIdentifiers(package, PackageContentType.WpfSchema));
		result = result.Concat(GetIdentifiers(package, PackageContentType.XamarinSchema));
		result = result.Concat(GetIdentifiers(package, PackageContentType.AvaloniaSchema));
		result = result.Concat(GetIdentifiers(package, PackageContentType.Image));
		result = result.Concat(GetIdentifiers(package, PackageContentType.MarkdownFile));
		return result.Distinct();
	}

	private static async Task<Dictionary<string, FoundPackageResult>> GetIdentifiers(List<InstalledPackage> packages, PackageContentType contentType)
	{
		var result = new Dictionary<string, FoundPackageResult>();

		if (packages.Count == 0)
			return result;

		foreach (var package in packages)
		{
			var identifiers = GetIdentifiers(package, contentType);

			AddIdentifiers(result, package, identifiers);
		}

		await Task.CompletedTask;
		return result;
	}

	private static IEnumerable<IdentifierAndContentType> GetIdentifiers(InstalledPackage package, PackageContentType contentType)
	{
		var installInfo = package.InstallInfo;

		// A package without InstallInfo contributes nothing and cannot be found.
		if (installInfo is null)
			return Array.Empty<IdentifierAndContentType>();

		// Repeated names within one list collapse before being tagged with the requested
		// contentType.
		IEnumerable<IdentifierAndContentType> toIdentifiers<T>(IEnumerable<T> items) where T : PMEntryBase
		{
			var identifiers = items.Select(x => x.sname).Distinct();
			return identifiers.Select(x => new IdentifierAndContentType(x, contentType));
		}

		// A content type not listed here yields no identifiers, so a typed search for it always
		// misses.
		return contentType switch
		{
			PackageContentType.Macro => toIdentifiers(installInfo.Macros),
			PackageContentType.MacroTemplate => toIdentifiers(installInfo.MacroTemplates),
			PackageContentType.WpfSchema => toIdentifiers(installInfo.XAMLS),
			PackageContentType.XamarinSchema => toIdentifiers(installInfo.XAMARIN),
			PackageContentType.AvaloniaSchema => toIdentifiers(installInfo.AvaloniaXamls),
			PackageContentType.Image => toIdentifiers(installInfo.Images),
			PackageContentType.MarkdownFile => toIdentifiers(installInfo.MarkdownEntries),
			_ => Array.Empty<IdentifierAndContentType>()
		};
	}

	/// <summary>
	/// An identifier already present keeps its first package and type. The default string comparer
	/// makes matching case-sensitive.
	/// </summary>
	private static void AddIdentifiers(Dictionary<string, FoundPackageResult> dictionary, InstalledPackage package, IEnumerable<IdentifierAndContentType> items)
	{
		foreach (var (identifier, contentType) in items)
		{
			if (dictionary.ContainsKey(identifier))
				continue;

			dictionary[identifier] = new FoundPackageResult(identifier, package, contentType);
		}
	}
}
