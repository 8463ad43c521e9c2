using OneOf;
using OneOf.Types;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.CacheUpdate
{
    [GenerateOneOf]
    public partial class RemoveResult : OneOfBase<Removed, NotRemoved, Error<ErrorData>>;

    [GenerateOneOf]
    public partial class UpdatableResult : OneOfBase<Updatable, NotAddedOrUpdated>;

    [GenerateOneOf]
    public partial class PackageDependencyResult : OneOfBase<List<MissingDependency>, NoMissingDependencies>;
}
