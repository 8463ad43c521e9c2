/*
 * Plain settings bag holding a DevOps type choice and two independent on/off flags, all freely
 * readable and writable.
 */
using SiMon_Common.Enums;

namespace SiMon_Common.Models
{
    public class InstanceSettings
    {
        public DevOpsType DevOpsType
        {
            get; set;
        }

        public bool UseQuickSave
        {
            get; set;
        }

        public bool DevOpsIsHostingHost
        {
            get; set;
        }
    }
}
