using OneOf;
using OneOf.Types;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.PackageStorage;

[OneOf.GenerateOneOfAttribute]
public partial class PackageStorageSearchResult : OneOfBase<FoundPackageResult, NotFound, Error<ErrorData>>
{
}

[OneOf.GenerateOneOfAttribute]
public partial class PackageStorageSearchResults : OneOfBase<List<FoundPackageResult>, Error<ErrorData>>
{
}
