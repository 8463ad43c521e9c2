using SiMon_Classes;
using RenreNo.WPF.Business;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Services;

/// <summary>
/// Exports every configuration area of the cache, unencrypted, into a new folder per transfer
/// under the local application data (RenreNo/AutoExports/&lt;host&gt;/&lt;process id&gt;/&lt;time&gt;),
/// the tree the backup view lists as profile, session and export.
/// </summary>
public class AutomaticExportService(ILogger logger) : IAutomaticExportService
{
    private readonly ILogger _Logger = logger;

    internal const string ExportFolderDateFormat = "yyyyMMdd_HHmmss";

    internal static string BackupRootPath => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "RenreNo", "AutoExports");

    public Task StartFullExportAfterTransfer(DevOpsCache exportCache)
    {
        return Task.Run(() =>
        {
            try
            {
                var exportPath = Path.Combine(BackupRootPath, string.Join("_", exportCache.Identifier.Split(Path.GetInvalidFileNameChars())),
                    Environment.ProcessId.ToString(), DateTime.Now.ToString(ExportFolderDateFormat));
                Directory.CreateDirectory(exportPath);

                ExportHelper.ExportBaseInformation(exportCache, exportPath);
                foreach (var item in ExportHelper.GetExportHelperItems().Where(x => x.ItemType != DevOpsExportType.BaseInformation))
                    ExportHelper.Export(exportCache, exportPath, item.ItemType, null);
            }
            catch (Exception ex)
            {
                _Logger.LogError(ex);
            }
        });
    }
}
