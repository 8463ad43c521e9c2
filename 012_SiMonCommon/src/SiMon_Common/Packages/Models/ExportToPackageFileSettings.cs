namespace SiMon_Common.Packages.Models;

public class ExportToPackageFileSettings
{
    /// <summary>
    /// Must point at an existing directory, otherwise the settings check fails before the target is
    /// touched.
    /// </summary>
    public string SourcePath { get; init; }
    public string TargetPath { get; init; }
    public bool CleanTargetDirectory { get; init; }
}
