using OneOf;
using OneOf.Types;


namespace SiMon_Common.ReturnValues;

[GenerateOneOf]
public partial class FindContainerResult: OneOfBase<ContainerInfo, Error<ErrorData>, DaemonOffline>
{
}
