using OneOf;
using OneOf.Types;


namespace SiMon_Common.ReturnValues
{
    [GenerateOneOf]
    public partial class TempDirectoryResult : OneOfBase<Success<string>, Error<ErrorData>>
    {
    }
}
