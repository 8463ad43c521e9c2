using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;

namespace SiMon_Common.Models;

/// <summary>
/// The profile that was logged in (null if none was found) and the host's answer.
/// </summary>
public record ProfileLoginResults(clsUserProfile? Profile, clsHostLoginResultArgs HostLoginResult);
