/*
 * Pairs a running container's info with its startup data.
 */
using SiMon_Common.Services.Docker;

namespace SiMon_Common.ReturnValues;

public record FoundContainerAndData(ContainerInfo RunningContainer,
                                   MsSqlDockerContainerStartupData StartupData)
{
}
