/*
 * Groups the exports written by one process ID and aggregates them for the backup tree. Paths and
 * sizes are gathered from each BackupExport in the Exports list, which starts empty and is filled
 * by callers. BackupProfile then aggregates these sessions in the same way.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SiMon_Classes;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces;

namespace RenreNo.WPF.Models;

public class BackupSession : IBackupElement
{
    public BackupSession(int pid)
    {
        PID = pid;
    }

    public int PID { get; }

    public string DisplayName => $"ProcessID {PID} ({Exports.Count} exports)";

    public List<BackupExport> Exports { get; } = [];

    /// <summary>
    /// Enumerable.Min over a non-nullable DateTime throws InvalidOperationException when Exports is
    /// empty, so read this only on a session that holds at least one export.
    /// </summary>
    public DateTime SmallestDateTime => Exports.Min(x => x.Date);

    public BackupItemType BackupItemType => BackupItemType.Session;

    public double DisplaySize => GetSizeInMebiByte();

    public List<string> GetAllFolderPaths()
    {
        var folders = new List<string>();
        foreach (var export in Exports)
        {
            var exportPaths = export.GetAllFolderPaths();
            if (exportPaths.IsNullOrEmpty())
            {
                continue;
            }

            folders.AddRange(exportPaths);
        }

        return folders;
    }

    public double GetSizeInMebiByte()
    {
        // Each export size is already rounded, so the sum adds rounded values: two 1,000,000-byte
        // exports give 0.95 + 0.95 = 1.9, and no exports give 0.
        var size = 0d;
        foreach (var export in Exports)
        {
            var sizeOfExport = export.GetSizeInMebiByte();
            size += sizeOfExport;
        }

        return size;
    }
}
