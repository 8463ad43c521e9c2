/*
 * Groups backup sessions under a profile name and answers the IBackupElement queries by
 * aggregating them. Folder paths come from each session, which in turn collects them from its
 * exports, and the size is the sum of the session sizes. The Sessions list starts empty and
 * callers fill it through its getter.
 */
using System.Collections.Generic;
using SiMon_Classes;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces;

namespace RenreNo.WPF.Models;

public class BackupProfile : IBackupElement
{
    public BackupProfile(string profileName)
    {
        ProfileName = profileName;
    }

    public string ProfileName { get; }

    /// <summary>
    /// The session count is read on each access, so it follows later additions to Sessions.
    /// </summary>
    public string DisplayName => $"Profile: {ProfileName} ({Sessions.Count} sessions)";

    public List<BackupSession> Sessions { get; } = [];
    public BackupItemType BackupItemType => BackupItemType.Profile;

    public double DisplaySize => GetSizeInMebiByte();

    public List<string> GetAllFolderPaths()
    {
        var folders = new List<string>();
        foreach (var session in Sessions)
        {
            var sessionFolders = session.GetAllFolderPaths();
            // Sessions whose path list fails the IsNullOrEmpty check add nothing, so AddRange only
            // ever receives lists that passed it.
            if (sessionFolders.IsNullOrEmpty())
            {
                continue;
            }

            folders.AddRange(sessionFolders);
        }

        return folders;
    }

    public double GetSizeInMebiByte()
    {
        // An empty profile yields 0; otherwise this is the sum of the already-rounded session
        // sums.
        var size = 0d;
        foreach (var session in Sessions)
        {
            var sizeOfSession = session.GetSizeInMebiByte();
            size += sizeOfSession;
        }

        return size;
    }
}
