using JetBrains.Annotations;
using OneOf;
using OneOf.Types;

namespace SiMon_Common.ReturnValues;

[GenerateOneOf]
[UsedImplicitly]
public partial class StartContainerResult : OneOfBase<Success<StartContainerResultData>,
    Error<ErrorData>,
    DaemonOffline>
{
}
