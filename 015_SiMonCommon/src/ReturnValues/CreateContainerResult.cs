using Docker.DotNet.Models;

using OneOf;
using OneOf.Types;


namespace SiMon_Common.ReturnValues;

[GenerateOneOf]
public partial class CreateContainerResult : OneOfBase<Success<CreateContainerResponse>, Error<ErrorData>, DaemonOffline>
{
}
