namespace SiMon_Common.Services.Docker;

/// <summary>
/// Container management (see DockerConstants and the container results in ReturnValues). The tools only
/// register these services; no member is called, so they carry none yet.
/// </summary>
public interface IDockerService
{
}

public class DockerService : IDockerService
{
}

/// <summary>
/// A SQL Server database in a container (see MsSqlDockerContainerStartupData); registered only.
/// </summary>
public interface IMsSqlDockerDatabaseService
{
}

public class MsSqlDockerDatabaseService : IMsSqlDockerDatabaseService
{
}
