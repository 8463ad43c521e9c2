using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using System.Text.RegularExpressions;

namespace SiMon_Common.Services
{
	public class ProfileStringService : IProfileStringService
	{
		public bool IsSimpleMatch(string profileString)
		{
			// Any non-blank string counts as a simple match, so this is only a blank check.
			if (string.IsNullOrWhiteSpace(profileString)) return false;
			return true;
		}

		public bool IsExtendedMatch(string profileString)
		{
			if (string.IsNullOrWhiteSpace(profileString)) return false;
			return _ExtendedProfileStringRegex.IsMatch(profileString);
		}

		public ProfileParams? GetExtendedMatch(string profileString)
		{
			Match match = _ExtendedProfileStringRegex.Match(profileString);
			if (!match.Success) return null;

			string username = "";
			string hostname = "";
			UserProfileType type = UserProfileType.Lokal;
			int port = 80;

			var groups = match.Groups;
			if (groups.TryGetValue("loginname", out var loginnameGroup) && loginnameGroup?.Value is string loginname)
			{ username = loginname; }
			if (groups.TryGetValue("hostname", out var hostnameGroup) && hostnameGroup?.Value is string host)
			{ hostname = host; }
			if (groups.TryGetValue("profiletype", out var profiletypeGroup) && profiletypeGroup?.Value is string profiletypeString)
			{
				// Only "1" maps to Online; the pattern allows just 0 or 1 here.
				type = profiletypeString switch
				{
					"1" => UserProfileType.Online,
					_ => UserProfileType.Lokal
				};
			}
			// The port is optional; without it, or if it does not fit in an int, it stays 80.
			if (groups.TryGetValue("port", out var portGroup) && portGroup?.Value is string portString && int.TryParse(portString, out var parsedPort))
			{
				port = parsedPort;
			}

			return new ProfileParams(username, hostname, type, port);
		}

		/// <summary>
		/// Lazy groups make the login name end at the first "@", e.g. "bob@host:8080/1" gives login
		/// "bob", host "host", port 8080, type Online. The pattern is unanchored, so extra text
		/// around a match is accepted.
		/// </summary>
		private readonly Regex _ExtendedProfileStringRegex = new Regex(@"(?<loginname>.+?)@(?<hostname>.+?)(:(?<port>[0-9]+))?/(?<profiletype>[01])");
	}
}
