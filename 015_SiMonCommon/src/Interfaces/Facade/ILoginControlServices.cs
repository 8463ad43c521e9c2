using SiMon_Classes;
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Interfaces.Facade;

/// <summary>
/// The services a login screen needs, as one dependency.
/// </summary>
public interface ILoginControlServices
{
    ILocalStorageService LocalStorageService { get; }
    ICredentialService CredentialService { get; }
    IHostLoginService HostLoginService { get; }
    ISimonDialogService DialogService { get; }
    ILogger LoggingService { get; }
    ICryptoService CryptoService { get; }
    ILocalisationService LocalisationService { get; }
    ITimeService TimeService { get; }
}
