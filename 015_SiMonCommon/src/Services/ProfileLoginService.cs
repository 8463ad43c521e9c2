/*
 * Logs a stored user profile into its host. It first resolves the profile, which can come from a
 * startup string. It then obtains a password, either from saved credentials or by asking the user
 * in a dialog. With the password it runs a host login, using a timeout read from local storage.
 * Each failure path notifies the user through the dialog service, except a cancelled password
 * prompt, and returns a ProfileLoginResults with a reason. Credentials are saved only after a
 * successful login, and only when the user ticked remember in the prompt.
 */
using PelroVan.WPF;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using System;
using System.Threading.Tasks;

namespace SiMon_Common.Services
{
	public class ProfileLoginService : IProfileLoginService
	{
		public ProfileLoginService(ISimonDialogService dialogService, ILocalStorageService localStorageService, IProfileStringService profileStringService,
			ICredentialService credentialService, IHostLoginService hostLoginService)
		{
			_DialogService = dialogService;
			_LocalStorageService = localStorageService;
			_ProfileStringService = profileStringService;
			_CredentialService = credentialService;
			_HostLoginService = hostLoginService;
		}

		/// <summary>
		/// An unknown profile string yields a result with no profile and reason ProfileNotFound, after
		/// notifying the user.
		/// </summary>
		public async Task<ProfileLoginResults> LoginProfileByProfileName(string profileString, clsHostLoginOptions? options = null)
		{
			clsUserProfile? profile = await EvaluateProfileString(profileString);

			if (profile == null)
			{
				await _DialogService.SendNotification("Profile not found", "Profile for startup parameter not found, please add profile and restart");
				clsHostLoginResultArgs hostLoginResult = new clsHostLoginResultArgs(UnsuccessfulHostRequestReason.ProfileNotFound, UnsuccessfulHostRequestReason.Unknown);
				return new ProfileLoginResults(null, hostLoginResult);
			}
			return await LoginProfile(profile, options);
		}

		public async Task<ProfileLoginResults> LoginProfile(clsUserProfile profile, clsHostLoginOptions? options = null)
		{
			(string? password, bool shouldRemember) = await AssureProfilePassword(profile);
			if (password == null)
			{
				clsHostLoginResultArgs hostLoginResult = new clsHostLoginResultArgs(UnsuccessfulHostRequestReason.InvalidPassword, UnsuccessfulHostRequestReason.Unknown);
				return new ProfileLoginResults(profile, hostLoginResult);
			}

			// The stored "TimeoutLoginAttempt" setting falls back to
			// CommonDefaults.TimeoutLoginAttempt. The same value is quoted in seconds in the
			// failure message.
			var hostLoginTimeout = await GetHostLoginTimeout();
			IHostLogin hostLogin = _HostLoginService.GetLogin(profile.Port, false, hostLoginTimeout);
			clsHostLoginResultArgs hostLoginResults = await hostLogin.TryLoginAsync(profile, password, options);
			bool loginSuccessful = hostLoginResults.WasSuccessful;
			if (!loginSuccessful)
			{
				await _DialogService.SendNotification("Login not successful", $"Could not login, host did not respond in time or host is currently offline. Try increasing the timeout value in the settings page (current value: {hostLoginTimeout} seconds)");
				return new ProfileLoginResults(profile, hostLoginResults);
			}

			// Writing happens only here, after the host accepted the password, so a wrong password
			// typed with remember ticked is never stored.
			if (shouldRemember)
			{
				_CredentialService.WriteCredentials(profile, password);
			}

			ProfileLoginResults result = new ProfileLoginResults(profile, hostLoginResults);
			return result;
		}

		private async Task<clsUserProfile?> EvaluateProfileString(string profileString)
		{
			if (string.IsNullOrWhiteSpace(profileString)) return null;

			var allProfiles = await _LocalStorageService.GetUserProfiles();
			// The extended form is tried first because the simple check accepts any non-blank
			// string and would otherwise catch every input.
			if (_ProfileStringService.IsExtendedMatch(profileString))
			{
				clsUserProfile? tempProfile = CreateProfileFromExtendedMatch(profileString);
				// The parsed string is turned into a temporary profile, and the stored profile is
				// chosen through clsUserProfile's own Equals.
				clsUserProfile? storedProfile = allProfiles.Find(profile => profile.Equals(tempProfile));
				return storedProfile;
			}

			if (_ProfileStringService.IsSimpleMatch(profileString))
			{
				// A simple string must equal a stored display name exactly. An empty profile list
				// yields null.
				clsUserProfile? storedProfile = allProfiles.Find(profile => profile.DisplayName.Equals(profileString));
				return storedProfile;
			}

			return null;
		}

		private async Task<int> GetHostLoginTimeout()
		{
			return await _LocalStorageService.GetStoredTimeoutSetting("TimeoutLoginAttempt", CommonDefaults.TimeoutLoginAttempt);
		}


		/// <summary>
		/// Builds a throwaway profile from the login name, host and type in the string. The type
		/// Online maps to true in the call below.
		/// </summary>
		private clsUserProfile? CreateProfileFromExtendedMatch(string profileString)
		{
			ProfileParams? matched = _ProfileStringService.GetExtendedMatch(profileString);
			if (matched == null) return null;

			string loginname = matched.LoginName;
			string hostname = matched.HostIdentifier;
			UserProfileType profiletype = matched.ProfileType;
			var result = clsUserProfile.CreateUser(loginname, hostname, profiletype == UserProfileType.Online, "", "No group", true, 80, false);
			return result;
		}

		private async Task<(string? password, bool shouldRemember)> AssureProfilePassword(clsUserProfile profile)
		{
			// Saved credentials come back with shouldRemember false, so a later successful login
			// does not write them again.
			if (_CredentialService.TryReadCredentials(profile, out string? password))
			{
				return (password, false);
			}

			bool shouldRemember = false;
			PasswordRequestResult requestResult = PasswordRequestResult.Unknown;
			PasswordDialogResult result = await _DialogService.SendPasswordRequest("Enter password", "Profile has no stored password. Please enter password:");
			// The handlers write the outer locals. Only the Invalid branch returns a real task,
			// which shows the incorrect-password notice before the result is checked.
			var resultTask = result.Match<Task>(
				(PasswordInput x) =>
				{
					password = x.Password;
					shouldRemember = x.ShouldRemember;
					requestResult = PasswordRequestResult.ValidAnswer;
					return Task.CompletedTask;
				},
				(Cancelled x) =>
				{
					requestResult = PasswordRequestResult.Cancelled;
					return Task.CompletedTask;
				},
				(Invalid x) =>
				{
					requestResult = PasswordRequestResult.InvalidPassword;
					return _DialogService.SendNotification("Password incorrect", "Password was incorrect");
				}
			);
			await resultTask;

			if (requestResult != PasswordRequestResult.ValidAnswer)
			{
				return (null, false);
			}

			// A valid answer can still carry a null password, and that case gets its own notice.
			if (password == null)
			{
				await _DialogService.SendNotification("No password provided", "No password was provided");
				return (null, false);
			}

			return (password, shouldRemember);
		}

		private readonly ISimonDialogService _DialogService;
		private readonly ILocalStorageService _LocalStorageService;
		private readonly IProfileStringService _ProfileStringService;
		private readonly ICredentialService _CredentialService;
		private readonly IHostLoginService _HostLoginService;
	}
}
