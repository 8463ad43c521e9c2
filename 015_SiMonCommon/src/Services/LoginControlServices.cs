/*
 * Groups eight services into one object, exposed through get-only properties, so a consumer can
 * take a single dependency instead of eight and the set cannot be swapped after construction.
 */
using SiMon_Common.Interfaces.Facade;
using SiMon_Common.Interfaces.Services;
using SiMon_Classes;

namespace SiMon_Common.Services;

public class LoginControlServices : ILoginControlServices
{
    public LoginControlServices(ILocalStorageService localStorageService,
        ILocalisationService localisationService,
        ICredentialService credentialService,
        IHostLoginService hostLoginService,
        ISimonDialogService dialogService,
        ILogger loggingService,
        ICryptoService cryptoService,
        ITimeService timeService)
    {
        // Arguments are stored as given without null checks; a null service surfaces only when a
        // caller uses that property.
        LocalStorageService = localStorageService;
        LocalisationService = localisationService;
        CredentialService = credentialService;
        HostLoginService = hostLoginService;
        DialogService = dialogService;
        LoggingService = loggingService;
        CryptoService = cryptoService;
        TimeService = timeService;
    }

    public ILocalStorageService LocalStorageService { get; }
    public ICredentialService CredentialService { get; }
    public IHostLoginService HostLoginService { get; }
    public ISimonDialogService DialogService { get; }
    public ILogger LoggingService { get; }
    public ICryptoService CryptoService { get; }
    public ILocalisationService LocalisationService { get; }
    public ITimeService TimeService { get; }
}
