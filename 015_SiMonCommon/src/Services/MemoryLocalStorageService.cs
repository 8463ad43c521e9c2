/*
 * Local storage that retains nothing between calls. Every getter returns either the default passed
 * in or a new empty object or collection, and every store, update, import and remove method
 * completes without effect. So after StoreIntSetting("Timeout", 5), a call to
 * GetStoredIntSetting("Timeout", 3) still returns 3. The only method that touches the file system
 * is LoadLocalImageBinaries, which reads an image file into the given object.
 */
using System.Collections.Generic;
using System.IO;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.ReturnValues;
using SiMon_Common.Services.Docker;
using SiMon_Common.Enums;
using SiMon_Common.Models;
using SiMon_Classes;
using System.Threading.Tasks;

namespace SiMon_Common.Services;

public class MemoryLocalStorageService : ILocalStorageService
{
    public async Task AssureProfileIsContainedInBag(clsUserProfile profile)
    {
        // Awaiting the already-completed task lets the method be async with no real work, so the
        // returned task finishes synchronously.
        await Task.CompletedTask;
    }

    public Dictionary<clsBilder, LocalImageInformation> CollectLocalImageInformation(
        IEnumerable<clsBilder> images, string hostNetworkName)
    {
        // Returns an empty dictionary whatever images and network name are passed, so no image
        // gets any local information.
        var result = new Dictionary<clsBilder, LocalImageInformation>();

        return result;
    }

    public async Task<List<clsUserProfileBag>> GetBagsForProfile(clsUserProfile profile)
    {
        await Task.CompletedTask;

        var result = new List<clsUserProfileBag>();

        return result;
    }

    public async Task<List<MsSqlDockerContainerStartupData>> GetMsSqlDockerContainerStartupData()
    {
        await Task.CompletedTask;

        var result = new List<MsSqlDockerContainerStartupData>();

        return result;
    }

    public async Task<MsSqlDockerContainerStartupData> GetMsSqlDockerContainerStartupData(string containerID)
    {
        // The container ID is not consulted; each call yields a new default-constructed entry,
        // never null.
        await Task.CompletedTask;

        var result = new MsSqlDockerContainerStartupData();

        return result;
    }

    public async Task<List<RecentDevOpsProject>> GetRecentDevOpsProjects()
    {
        await Task.CompletedTask;

        var result = new List<RecentDevOpsProject>();

        return result;
    }

    public async Task<bool> GetStoredBoolSetting(string key, bool defaultValue)
    {
        await Task.CompletedTask;

        // The key is ignored and the caller's default becomes the result, as in the other typed
        // getters below.
        var result = defaultValue;

        return result;
    }

    public async Task<bool> GetStoredDialogConfirmationSetting(string dialogKey, bool defaultValue)
    {
        await Task.CompletedTask;

        var result = defaultValue;

        return result;
    }

    public async Task<int> GetStoredIntSetting(string key, int defaultValue)
    {
        await Task.CompletedTask;

        var result = defaultValue;

        return result;
    }

    public async Task<string> GetStoredStringSetting(string key, string defaultValue)
    {
        await Task.CompletedTask;

        // LocalisationService passes the English description as this default, so with this storage
        // the stored localisation always resolves to English.
        var result = defaultValue;

        return result;
    }

    public async Task<CurrentAppTheme> GetStoredThemeSetting(CurrentAppTheme defaultTheme = CurrentAppTheme.Dark)
    {
        await Task.CompletedTask;

        // Because the parameter is optional, the result is Dark when the caller passes no theme.
        var result = defaultTheme;

        return result;
    }

    public async Task<int> GetStoredTimeoutSetting(string timeoutKey, int defaultValue)
    {
        await Task.CompletedTask;

        var result = defaultValue;

        return result;
    }

    public async Task<List<clsUserProfileBag>> GetUserProfileBags()
    {
        await Task.CompletedTask;

        var result = new List<clsUserProfileBag>();

        return result;
    }

    public async Task<clsUserProfileContainer> GetUserProfileContainer()
    {
        await Task.CompletedTask;

        // The container is built with null for all three constructor arguments rather than with
        // empty collections.
        var result = new clsUserProfileContainer(null, null, null);

        return result;
    }

    public async Task<List<clsUserProfile>> GetUserProfiles()
    {
        await Task.CompletedTask;

        var result = new List<clsUserProfile>();

        return result;
    }

    /// <summary>
    /// The file paths are ignored and an empty list is returned, so an import driven by this result
    /// has nothing to import.
    /// </summary>
    public async Task<List<(clsUserProfile, string)>> GetUserProfilesAndPasswordsFromLocalFileStorage(List<string> filepaths)
    {
        await Task.CompletedTask;

        var result = new List<(clsUserProfile, string)>();

        return result;
    }

    public async Task<List<clsUserProfile>> GetUserProfilesFromLocalFileStorage(List<string> filepaths)
    {
        await Task.CompletedTask;

        var result = new List<clsUserProfile>();

        return result;
    }

    public async Task ImportProfiles(List<clsUserProfile> profiles)
    {
        await Task.CompletedTask;
    }

    public async Task ImportProfilesAndPasswords(List<(clsUserProfile, string)> profilesAndPasswords)
    {
        await Task.CompletedTask;
    }

    public async Task LoadLocalImageBinaries(clsBilder image, string filepath)
    {
        // A missing file is not treated as an error: the image is left unchanged and BinaryUpdate
        // keeps its previous value.
        if (!File.Exists(filepath))
            return;

        // Read failures from ReadAllBytesAsync, such as denied access, propagate to the caller as
        // exceptions.
        image.Binary = await File.ReadAllBytesAsync(filepath);
        // The flag is set only after Binary has been assigned, so a failed read never marks the
        // image as updated.
        image.BinaryUpdate = true;
    }

    public async Task RemoveAllStoredProfileData()
    {
        await Task.CompletedTask;
    }

    public async Task RemoveLocalImageForNetworkName(string hostNetworkName, clsBilder image)
    {
        await Task.CompletedTask;
    }

    public async Task RemoveLocalImagesForNetworkName(string hostNetworkName, IEnumerable<long> imageIDsToKeep)
    {
        // The IDs to keep are never enumerated, so a lazily evaluated sequence passed here runs
        // none of its code.
        await Task.CompletedTask;
    }

    public async Task RemoveMsSqlDockerContainerStartupData(string containerID)
    {
        await Task.CompletedTask;
    }

    public async Task RemoveRecentDevOpsProject(RecentDevOpsProject item)
    {
        await Task.CompletedTask;
    }

    public async Task RemoveStoredProfile(clsUserProfile profile)
    {
        await Task.CompletedTask;
    }

    public async Task RemoveStoredProfileBag(clsUserProfileBag bag, bool deleteContainingProfiles)
    {
        await Task.CompletedTask;
    }

    public async Task RemoveStoredProfileFromBag(clsUserProfileBag bag, clsUserProfile profile)
    {
        await Task.CompletedTask;
    }

    public async Task StoreBoolSetting(string key, bool value)
    {
        await Task.CompletedTask;
    }

    public async Task StoreDialogConfirmationSetting(string dialogKey, bool value)
    {
        await Task.CompletedTask;
    }

    public async Task StoreIntSetting(string key, int value)
    {
        await Task.CompletedTask;
    }

    public async Task StoreLocalImageBinaries(string hostNetworkName, clsBilder image)
    {
        await Task.CompletedTask;
    }

    public async Task StoreStringSetting(string key, string value)
    {
        await Task.CompletedTask;
    }

    public async Task StoreThemeSetting(CurrentAppTheme theme)
    {
        await Task.CompletedTask;
    }

    public async Task StoreTimeoutSetting(string timeoutKey, int timeoutValue)
    {
        await Task.CompletedTask;
    }

    public async Task UpdateOrInsertMsSqlDockerContainerStartupData(MsSqlDockerContainerStartupData item)
    {
        await Task.CompletedTask;
    }

    public async Task UpdateOrInsertRecentDevOpsProject(RecentDevOpsProject item)
    {
        await Task.CompletedTask;
    }

    public async Task UpdateOrInsertUserProfile(clsUserProfile profile)
    {
        await Task.CompletedTask;
    }

    public async Task UpdateOrInsertUserProfileBag(clsUserProfileBag profilebag)
    {
        await Task.CompletedTask;
    }
}
