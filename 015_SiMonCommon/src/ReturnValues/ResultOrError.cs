using JetBrains.Annotations;
using OneOf;
using OneOf.Types;

namespace SiMon_Common.ReturnValues;

[GenerateOneOf]
[UsedImplicitly]
public partial class ResultOrError<T>: OneOfBase<Success<T>, Error<ErrorData>>
{
}
