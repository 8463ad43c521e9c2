using OneOf;
using OneOf.Types;

namespace SiMon_Common.ReturnValues;

[GenerateOneOf]
public partial class DockerResult: OneOfBase<Success, Error<ErrorData>, DaemonOffline>
{
}
