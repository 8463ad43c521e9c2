/*
 * Record carrying both the previous and the new host status.
 */
using SiMon_Classes;

namespace SiMon_Common.Messages;

public record HostStatusChangeMessage(HostInstanceStatus OldStatus, HostInstanceStatus NewStatus);
