using System.Collections.Generic;
using OneOf;
using OneOf.Types;

namespace SiMon_Common.ReturnValues;

[GenerateOneOf]
public partial class RunningContainerResult : OneOfBase<Dictionary<string, FoundContainerAndData>,
    Error<ErrorData>,
    DaemonOffline>
{
}
