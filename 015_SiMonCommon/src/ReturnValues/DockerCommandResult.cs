using OneOf;
using OneOf.Types;

namespace SiMon_Common.ReturnValues;

[GenerateOneOf]
public partial class DockerCommandResult : OneOfBase<Success<string>, Error<ErrorData>, DaemonOffline>
{

}
