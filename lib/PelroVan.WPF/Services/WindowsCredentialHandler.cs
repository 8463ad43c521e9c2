using SiMon_Common.Services;

namespace PelroVan.WPF.Services;

/// <summary>
/// Credential store of the Windows tools. Stand-in: the Windows credential manager is not
/// reachable here, so credentials are kept in memory for the life of the program.
/// </summary>
public class WindowsCredentialHandler : MemoryCredentialHandler
{
}
