using OneOf;
using OneOf.Types;

namespace SiMon_Common.ReturnValues
{
    [GenerateOneOf]
    public partial class CreateInitScriptResult: OneOfBase<Success, Error<ErrorData>>
    {
    }
}
