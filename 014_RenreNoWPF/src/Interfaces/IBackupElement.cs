using RenreNo.WPF.Enums;

namespace RenreNo.WPF.Interfaces;

/// <summary>
/// One node of the backup tree (profile, session or export).
/// </summary>
public interface IBackupElement
{
    string DisplayName { get; }
    BackupItemType BackupItemType { get; }
    double DisplaySize { get; }
    List<string> GetAllFolderPaths();
    double GetSizeInMebiByte();
}
