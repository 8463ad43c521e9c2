using OneOf.Types;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Services;

using OneOf;

[GenerateOneOf]
public partial class FoundPackageProjectsResult: OneOfBase<PackageProjectInformationCollection, Error<ErrorData>>
{
}
