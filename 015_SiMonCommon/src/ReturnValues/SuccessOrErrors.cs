using OneOf.Types;

namespace SiMon_Common.ReturnValues;

using OneOf;

[GenerateOneOf]
public partial class SuccessOrErrors: OneOfBase<Success, List<Error<ErrorData>>>
{
}
