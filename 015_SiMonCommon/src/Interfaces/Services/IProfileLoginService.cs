using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Models;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Logs a stored user profile in at its host.
/// </summary>
public interface IProfileLoginService
{
    Task<ProfileLoginResults> LoginProfileByProfileName(string profileString, clsHostLoginOptions? options = null);

    Task<ProfileLoginResults> LoginProfile(clsUserProfile profile, clsHostLoginOptions? options = null);
}
