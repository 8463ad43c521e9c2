/*
 * Supplies the set of cache section updaters that an update or removal iterates over.
 */
namespace SiMon_Common.Packages.Contracts;

public interface ICacheUpdaterFactory
{
    IEnumerable<ICacheSectionUpdater> Get();
}
