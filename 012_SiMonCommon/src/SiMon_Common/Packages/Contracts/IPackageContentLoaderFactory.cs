/*
 * Supplies every content loader that an import runs through.
 */
namespace SiMon_Common.Packages.Contracts;

public interface IPackageContentLoaderFactory
{
    IEnumerable<IPackageContentLoader> Get();
}
