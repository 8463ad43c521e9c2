/*
 * Builds a three-level tree of automatic exports from the folders under
 * AutomaticExportService.BackupRootPath. Each first-level folder becomes a profile, each
 * numerically named folder inside it becomes a session, and each folder inside a session becomes
 * an export with a date and a total byte size. The tree is rebuilt on construction and whenever
 * the load command runs.
 */
using System.Globalization;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using RenreNo.WPF.Services;

namespace RenreNo.WPF.ViewModels;

/// <summary>
/// Lists the automatic exports written after transfers as profile, session and export.
/// </summary>
public partial class AutoBackupViewModel : DevOpsViewModelBase
{
    public AutoBackupViewModel(IMessageService messageService, ILogger logger) : base(messageService, logger)
    {
        LoadBackups();
    }

    public ObservableCollection<BackupProfile> Profiles { get; } = [];

    [RelayCommand]
    private void LoadBackups()
    {
        // Clearing first makes a reload replace the tree instead of appending to it; a missing
        // root leaves it empty.
        Profiles.Clear();
        var root = AutomaticExportService.BackupRootPath;
        if (!Directory.Exists(root)) return;

        foreach (var profileDirectory in Directory.GetDirectories(root))
        {
            var profile = new BackupProfile(Path.GetFileName(profileDirectory));
            foreach (var sessionDirectory in Directory.GetDirectories(profileDirectory))
            {
                // Session folders whose names are not integers, such as "old", are skipped.
                if (!int.TryParse(Path.GetFileName(sessionDirectory), out var pid)) continue;
                var session = new BackupSession(pid);
                foreach (var exportDirectory in Directory.GetDirectories(sessionDirectory))
                {
                    // A folder named in the export date format yields that date; any other name
                    // falls back to the folder's creation time.
                    var date = DateTime.TryParseExact(Path.GetFileName(exportDirectory), AutomaticExportService.ExportFolderDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out var parsed)
                        ? parsed : Directory.GetCreationTime(exportDirectory);
                    // Sums every file in all subfolders, so files of 1200 and 800 bytes give 2000.
                    var size = new DirectoryInfo(exportDirectory).EnumerateFiles("*", SearchOption.AllDirectories).Sum(x => x.Length);
                    session.Exports.Add(new BackupExport(exportDirectory, date, size, ExportReason.Automatic));
                }

                // Sessions without exports are dropped, but the profile is still added even if it
                // ends up with no sessions.
                if (session.Exports.Count > 0) profile.Sessions.Add(session);
            }

            Profiles.Add(profile);
        }
    }
}
