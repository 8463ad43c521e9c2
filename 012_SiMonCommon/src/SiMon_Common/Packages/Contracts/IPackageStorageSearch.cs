using System.Collections.Generic;
using System.Threading.Tasks;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.PackageStorage;

namespace SiMon_Common.Packages.Contracts;

/// <summary>
/// Provides search functionality across all installed packages and their content.
/// </summary>
/// <remarks>
/// This interface extends package storage with content-level search capabilities,
/// allowing discovery of items by content type and identifier across package boundaries.
/// </remarks>
public interface IPackageStorageSearch
{
    /// <summary>
    /// Searches for a content item by identifier across all package content types.
    /// </summary>
    /// <param name="identifier">The identifier of the content item to find.</param>
    /// <returns>
    /// The last found content item, or null if none found.
    /// </returns>
    Task<PackageStorageSearchResult> SearchPackagesForIdentifier(string identifier);

    /// <summary>
    /// Searches for a content item by identifier and specific content type.
    /// </summary>
    /// <param name="identifier">The identifier of the content item to find.</param>
    /// <param name="contentType">The type of content to search for.</param>
    /// <returns>
    ///   The content item if found within the specified content type;
    /// </returns>
    Task<PackageStorageSearchResult> SearchPackagesForIdentifier(string identifier, PackageContentType contentType);


    /// <summary>
    /// Searches for multiple content items by identifier across all package content types.
    /// </summary>
    /// <param name="identifiers">The identifiers of the content items to find.</param>
    /// <returns>
    /// The last found content item, or null if none found.
    /// </returns>
    Task<PackageStorageSearchResults> SearchPackagesForIdentifiers(IEnumerable<string> identifiers);

    /// <summary>
    /// Searches for multiple content items by identifier and specific content type.
    /// </summary>
    /// <param name="identifiers">The identifiers of the content items to find.</param>
    /// <param name="contentType">The type of content to search for.</param>
    /// <returns>
    /// The first content item found, or null if none found.
    /// </returns>
    Task<PackageStorageSearchResults> SearchPackagesForIdentifiers(IEnumerable<string> identifiers, PackageContentType contentType);
}
