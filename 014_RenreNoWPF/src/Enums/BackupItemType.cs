namespace RenreNo.WPF.Enums;

/// <summary>
/// Levels of the backup tree: profile, session, export.
/// </summary>
public enum BackupItemType
{
    Profile,
    Session,
    Export,
}
