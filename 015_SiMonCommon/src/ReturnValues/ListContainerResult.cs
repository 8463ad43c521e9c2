using OneOf;
using OneOf.Types;

using System.Collections.Generic;

namespace SiMon_Common.ReturnValues;

[GenerateOneOf]
public partial class ListContainerResult: OneOfBase<List<ContainerInfo>, DaemonOffline>
{
}
