/*
 * Package content loaders. The non-generic form loads straight into an import container. The
 * generic form tags a loader with its content type and returns typed loading results.
 */
using SiMon_Classes;
using SiMon_Common.Packages.ContentLoader;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.Contracts
{
    public interface IPackageContentLoader
    {
        Task LoadAndAddContent(PackageImportContainer container, ContentLoaderSettings settings);
    }

    public interface IPackageContentLoader<TEntry, TSimonType> : IPackageContentLoader
        where TEntry : PMEntryBase
    {
        PackageContentType ContentType { get; }

        Task<List<LoadingResult<TEntry, TSimonType>>> LoadContent(ContentLoaderSettings settings);
    }
}
