using SiMon_Classes;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Answers which rights the user of a profile has.
/// </summary>
public interface IProfileInformationService
{
    bool IsAdministratorUserProfile(clsUserProfile profile);
    bool IsDevOpsUserProfile(clsUserProfile profile);
    bool IsAdminUser(clsUser user);
    bool IsDevOpsUser(clsUser user);
}
