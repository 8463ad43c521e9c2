/*
 * Resolves multi-package settings into a list of package files, or returns error data instead.
 */
using OneOf;
using OneOf.Types;
using SiMon_Common.Packages.MultiplePackages;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.Contracts
{
    public interface IMultiPackageResolver
    {
        OneOf<List<FileInfo>, Error<ErrorData>> Resolve(LoadMultiplePackagesSettings settings);
    }
}
