/*
 * Persists app state on this machine, mostly behind async methods. It covers typed settings read
 * with a caller-supplied default, user profiles grouped into bags, recent DevOps projects, SQL
 * Server Docker container startup data keyed by container id, and image binaries stored per host
 * network name. Projects, container data, profiles and bags are written through UpdateOrInsert
 * methods.
 */
using SiMon_Classes;
using SiMon_Common.Enums;
using SiMon_Common.Models;
using SiMon_Common.Services.Docker;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Settings, user profiles, recent projects, container data and local image copies kept on this machine.
/// </summary>
public interface ILocalStorageService
{
    Task AssureProfileIsContainedInBag(clsUserProfile profile);
    /// <summary>
    /// Unlike most members this one is synchronous; it maps each given image to its local
    /// information for the named host network.
    /// </summary>
    Dictionary<clsBilder, LocalImageInformation> CollectLocalImageInformation(IEnumerable<clsBilder> images, string hostNetworkName);
    Task<List<clsUserProfileBag>> GetBagsForProfile(clsUserProfile profile);
    Task<List<MsSqlDockerContainerStartupData>> GetMsSqlDockerContainerStartupData();
    Task<MsSqlDockerContainerStartupData> GetMsSqlDockerContainerStartupData(string containerID);
    Task<List<RecentDevOpsProject>> GetRecentDevOpsProjects();
    Task<bool> GetStoredBoolSetting(string key, bool defaultValue);
    Task<bool> GetStoredDialogConfirmationSetting(string dialogKey, bool defaultValue);
    Task<int> GetStoredIntSetting(string key, int defaultValue);
    Task<string> GetStoredStringSetting(string key, string defaultValue);
    /// <summary>
    /// Without an argument the fallback theme is Dark, not Undefined.
    /// </summary>
    Task<CurrentAppTheme> GetStoredThemeSetting(CurrentAppTheme defaultTheme = CurrentAppTheme.Dark);
    Task<int> GetStoredTimeoutSetting(string timeoutKey, int defaultValue);
    Task<List<clsUserProfileBag>> GetUserProfileBags();
    Task<clsUserProfileContainer> GetUserProfileContainer();
    Task<List<clsUserProfile>> GetUserProfiles();
    /// <summary>
    /// Reads profiles from the given file paths, either alone or paired with a password string.
    /// </summary>
    Task<List<(clsUserProfile, string)>> GetUserProfilesAndPasswordsFromLocalFileStorage(List<string> filepaths);
    Task<List<clsUserProfile>> GetUserProfilesFromLocalFileStorage(List<string> filepaths);
    Task ImportProfiles(List<clsUserProfile> profiles);
    /// <summary>
    /// Takes the same shape that the matching read returns, so the result of a read can be passed
    /// straight in.
    /// </summary>
    Task ImportProfilesAndPasswords(List<(clsUserProfile, string)> profilesAndPasswords);
    Task LoadLocalImageBinaries(clsBilder image, string filepath);
    Task RemoveAllStoredProfileData();
    Task RemoveLocalImageForNetworkName(string hostNetworkName, clsBilder image);
    /// <summary>
    /// The ID list names the images to keep for that host network.
    /// </summary>
    Task RemoveLocalImagesForNetworkName(string hostNetworkName, IEnumerable<long> imageIDsToKeep);
    Task RemoveMsSqlDockerContainerStartupData(string containerID);
    Task RemoveRecentDevOpsProject(RecentDevOpsProject item);
    Task RemoveStoredProfile(clsUserProfile profile);
    /// <summary>
    /// The flag decides whether the bag's profiles are removed along with it.
    /// </summary>
    Task RemoveStoredProfileBag(clsUserProfileBag bag, bool deleteContainingProfiles);
    Task RemoveStoredProfileFromBag(clsUserProfileBag bag, clsUserProfile profile);
    Task StoreBoolSetting(string key, bool value);
    Task StoreDialogConfirmationSetting(string dialogKey, bool value);
    Task StoreIntSetting(string key, int value);
    Task StoreLocalImageBinaries(string hostNetworkName, clsBilder image);
    Task StoreStringSetting(string key, string value);
    Task StoreThemeSetting(CurrentAppTheme theme);
    Task StoreTimeoutSetting(string timeoutKey, int timeoutValue);
    Task UpdateOrInsertMsSqlDockerContainerStartupData(MsSqlDockerContainerStartupData item);
    Task UpdateOrInsertRecentDevOpsProject(RecentDevOpsProject item);
    Task UpdateOrInsertUserProfile(clsUserProfile profile);
    Task UpdateOrInsertUserProfileBag(clsUserProfileBag profilebag);
}
