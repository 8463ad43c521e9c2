using OneOf.Types;
using OneOf;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.Models;

[GenerateOneOf]
public partial class ExtractionResult : OneOfBase<Extracted, Error<ErrorData>>
{
}
