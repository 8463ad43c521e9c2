using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Enums;

namespace SiMon_Common.Messages;

/// <summary>
/// A login of a user profile was tried: whether it worked, the socket, the user's start schema and
/// XAML tag, and the theme.
/// </summary>
public record UserLoginAttemptMessage(clsUserProfile Profile, bool Successful, IWebsocket? Socket = null,
    string StartupSchema = "", string UserXamlTag = "", CurrentAppTheme Theme = CurrentAppTheme.Dark);
