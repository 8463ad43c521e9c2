/*
 * Wraps container details, and required forces ContainerInfo to be set on creation.
 */
namespace SiMon_Common.ReturnValues
{
    public class StartContainerResultData
    {
        public required ContainerInfo ContainerInfo { get; set; }
    }
}
