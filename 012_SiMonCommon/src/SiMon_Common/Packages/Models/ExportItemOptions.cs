/*
 * Export options; Default builds a fresh instance on every access.
 */
namespace SiMon_Common.Packages.Models;

public class ExportItemOptions
{
    public bool DontOverwrite { get; set; } = false;

    public static ExportItemOptions Default { get => new(); }
}
