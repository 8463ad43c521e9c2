using OneOf.Types;
using OneOf;

using SiMon_Common.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.PackageStorage
{
    [GenerateOneOf]
    public partial class InstalledPackagesResult : OneOfBase<List<InstalledPackage>, Error<ErrorData>> { }
}
