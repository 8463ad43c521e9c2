using OneOf;
using OneOf.Types;


namespace SiMon_Common.ReturnValues
{
    [GenerateOneOf]
    public partial class ContainerStatusResult : OneOfBase<bool, Error<ErrorData>, DaemonOffline>
    {
    }
}
