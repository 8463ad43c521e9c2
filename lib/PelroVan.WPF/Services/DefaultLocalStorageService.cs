using SiMon_Common.Interfaces.Services;
using SiMon_Common.Services;

namespace PelroVan.WPF.Services;

/// <summary>
/// Local settings/profile storage of the Windows tools; keeps its data like
/// MemoryLocalStorageService and holds the credential service profiles' passwords go to.
/// </summary>
public class DefaultLocalStorageService : MemoryLocalStorageService
{
    public DefaultLocalStorageService(ICredentialService credentialService)
    {
        CredentialService = credentialService;
    }

    public ICredentialService CredentialService { get; }
}
