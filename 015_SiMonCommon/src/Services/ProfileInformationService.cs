/*
 * Decides whether a user profile belongs to an administrator or a DevOps user. It looks up the
 * profile's login name among the users held in the shared cache, then checks that user's rights
 * fields. A profile with no blank-free login name, or with no cached user, is neither.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using System.Linq;

namespace SiMon_Common.Services
{
	public class ProfileInformationService : IProfileInformationService
	{
		public ProfileInformationService(clsCacheBase cache)
		{
			_Cache = cache;
		}

		public bool IsAdministratorUserProfile(clsUserProfile profile)
		{
			if (!TryFindCachedUser(profile, out clsUser? user)) return false;
			if (user == null) return false;

			return IsAdminUser(user);
		}

		public bool IsDevOpsUserProfile(clsUserProfile profile)
		{
			if (!TryFindCachedUser(profile, out clsUser? user)) return false;
			if (user == null) return false;

			// Administrators count as DevOps users too, so IsDevOpsUserProfile is a superset of
			// IsAdministratorUserProfile.
			if (IsAdminUser(user)) return true;

			return IsDevOpsUser(user);
		}

		/// <summary>
		/// Admin and SuperAdmin config-view rights both count as administrator.
		/// </summary>
		public bool IsAdminUser(clsUser user) => user.rightConfigView == clsUser.UserTyp.Admin || user.rightConfigView == clsUser.UserTyp.SuperAdmin;

		public bool IsDevOpsUser(clsUser user) => user.rightCalcView == 1;

		private bool TryFindCachedUser(clsUserProfile profile, out clsUser? user)
		{
			user = null;
			string? loginname = profile.LoginName;
			if (string.IsNullOrWhiteSpace(loginname)) return false;

			// The first cached user whose Benutzername passes EqualTo against the login name is
			// used.
			user = _Cache.CachedUser
				.Where(x => x.Benutzername.EqualTo(loginname))
				.FirstOrDefault();
			return user != null;
		}

		private readonly clsCacheBase _Cache;
	}
}
