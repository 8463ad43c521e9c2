/*
 * Describes one exported backup folder, the leaf of the profile, session and export tree. It keeps
 * the path, timestamp, reason, extra info and byte size given at construction. Through the
 * IBackupElement members it reports its size in mebibytes and its single folder path, which
 * BackupSession and BackupProfile sum and collect.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using SiMon_Classes;
using RenreNo.WPF.Enums;
using RenreNo.WPF.Interfaces;

namespace RenreNo.WPF.Models;

public class BackupExport : IBackupElement
{
    public BackupExport(string path, DateTime date, long size, ExportReason exportReason, string exportInfo = "")
    {
        FolderPath = path;
        Date = date;
        ExportReason = exportReason;
        ExportInfo = exportInfo;
        FolderSizeInBytes = size;
    }

    public string FolderPath { get; }
    public DateTime Date { get; }
    public ExportReason ExportReason { get; }
    public string ExportInfo { get; }
    private const string _DisplayDateFormat = "yy/MM/dd HH:mm:ss";
    public long FolderSizeInBytes { get; }
    /// <summary>
    /// Divides bytes by 1024² and rounds to two decimals, so 1,572,864 bytes gives 1.5 and
    /// 1,000,000 bytes gives 0.95.
    /// </summary>
    public double FolderSizeInMebiBytes => Math.Round(FolderSizeInBytes / Math.Pow(1024, 2), 2);

    /// <summary>
    /// Combines the GetEnumDescription text of the reason with the date in two-digit-year format,
    /// for example "(24/03/05 14:07:09)".
    /// </summary>
    public string DisplayName =>
        ExportReason.GetEnumDescription() + " (" + Date.ToString(_DisplayDateFormat) + ")";

    public BackupItemType BackupItemType => BackupItemType.Export;

    public double DisplaySize => GetSizeInMebiByte();

    public List<string> GetAllFolderPaths()
    {
        // A new one-element list is returned on each call, so callers can append to it without
        // touching this export.
        return [FolderPath];
    }

    public double GetSizeInMebiByte()
    {
        return FolderSizeInMebiBytes;
    }
}
