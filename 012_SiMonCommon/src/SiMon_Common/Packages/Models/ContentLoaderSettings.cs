using SiMon_Classes;

namespace SiMon_Common.Packages.Models;

/// <summary>
/// What one content loader run reads: the package description, the directory the package was
/// extracted to, and where progress goes.
/// </summary>
public class ContentLoaderSettings
{
    public required clsPaketBeschreibung PackageInfo { get; init; }
    public required string LoadingLocation { get; init; }
    public required IProgress<clsDateString> Progress { get; init; }
}
