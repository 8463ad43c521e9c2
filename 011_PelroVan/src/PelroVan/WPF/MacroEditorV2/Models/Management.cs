/*
 * Models what a page import needs. Each requirement records whether a named item is in the cache
 * and in the export, whether it is a system entry and whether to create it, and for templates the
 * packages involved. A result records whether the import was accepted and which names to create.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Models;

public partial class PageImportRequirement : ObservableObject
{
  [ObservableProperty]
  public partial bool InCache { get; set; }
  [ObservableProperty]
  public partial bool InExport { get; set; }
  [ObservableProperty]
  public partial bool IsSystemDK { get; set; }
  [ObservableProperty]
  public partial bool CreateDuringImport { get; set; }

  /// <summary>
  /// Rebuilt on each read from Packages, e.g. "A (1.0), B (2)"; an empty list gives "No/unknown
  /// packages".
  /// </summary>
  public string PackageInformation { get => CreatePackageInformationString(); }
  private string CreatePackageInformationString()
  {
    var names = Packages.Select(x => x.Name + " (" + x.Version + ")");
    var s = string.Join(", ", names);
    return string.IsNullOrWhiteSpace(s) ?
      "No/unknown packages" :
      s;
  }
  public List<EditorPageExportPackageData> Packages { get; } = [];
  [ObservableProperty]
  public partial string Name { get; set; } = "";

  private PageImportRequirement() { }

  public static PageImportRequirement DataKonfigRequirement(string name, bool inCache, bool inExport)
  {
    // Any name starting with "@" is flagged as a system entry.
    var isSystemDK = name.StartsWith("@");
    return new PageImportRequirement()
    {
      Name = name,
      InCache = inCache,
      InExport = inExport,
      IsSystemDK = isSystemDK
    };
  }

  public static PageImportRequirement MacroTemplateRequirement(string name, bool inCache, List<EditorPageExportPackageData> packages)
  {
    // Template requirements always have InExport false, and IsSystemDK stays false.
    var req = new PageImportRequirement()
    {
      Name = name,
      InCache = inCache,
      InExport = false,
    };
    req.Packages.AddRange(packages);
    return req;
  }
}

public class PageImportResult(
  bool importAccepted,
  List<string>? dKsToCreate = null)
{
  public bool ImportAccepted { get; } = importAccepted;
  /// <summary>
  /// A null list becomes an empty one, so DKsToCreate is never null.
  /// </summary>
  public List<string> DKsToCreate { get; } = dKsToCreate ?? [];
}
