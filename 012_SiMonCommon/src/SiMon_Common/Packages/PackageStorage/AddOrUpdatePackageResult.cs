using OneOf;
using OneOf.Types;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.PackageStorage;

[GenerateOneOf]
public partial class AddOrUpdatePackageResult : OneOfBase<Success, Error<ErrorData>>

{ }
