using OneOf.Types;
using OneOf;
using LorlaTec.Models;
using LorlaTec.ReturnValues;

namespace LorlaTec.Packages.PackageStorage
{
    [GenerateOneOf]
    public partial class InstalledPackageResult : OneOfBase<InstalledPackage, Error<ErrorData>> { }
}
