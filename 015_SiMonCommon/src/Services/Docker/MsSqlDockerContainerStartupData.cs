namespace SiMon_Common.Services.Docker;

/// <summary>
/// The data an SQL Server container was started with, as kept by the local storage.
/// </summary>
public class MsSqlDockerContainerStartupData
{
}
