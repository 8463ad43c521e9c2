/*
 * Holds one container's creation time, image, ID, state and status, with string properties
 * starting empty rather than null.
 */
using System;

namespace SiMon_Common.ReturnValues
{
    public class ContainerInfo
    {
        public DateTime Created { get; set; }
        public string ImageName { get; set; } = string.Empty;
        public string ContainerID { get; set; } = string.Empty;
        public string State { get; set; } = string.Empty;
        public string Status { get; set; } = string.Empty;
    }
}
