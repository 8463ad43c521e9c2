using OneOf;
using OneOf.Types;

using Docker.DotNet;

namespace SiMon_Common.ReturnValues;

[GenerateOneOf]
public partial class DockerAttachResult: OneOfBase<Success<MultiplexedStream>, Error<ErrorData>, DaemonOffline>
{
}
