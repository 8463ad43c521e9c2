using OneOf;
using OneOf.Types;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.Services;

[OneOf.GenerateOneOfAttribute]
public partial class PackageCreatorResults : OneOfBase<FileCreatorResults, List<Error<ErrorData>>>
{
}
