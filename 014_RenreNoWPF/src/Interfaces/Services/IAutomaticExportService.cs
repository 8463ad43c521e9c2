using RenreNo.WPF.Models;

namespace RenreNo.WPF.Interfaces.Services;

/// <summary>
/// Writes a backup of the host's configuration after each transfer.
/// </summary>
public interface IAutomaticExportService
{
    Task StartFullExportAfterTransfer(DevOpsCache exportCache);
}
