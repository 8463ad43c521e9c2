/*
 * Holds settings for exporting one kind of package content, such as its directory, file filter,
 * entry type, start and end patterns, and sample detection. With the defaults, the content counts
 * as an export type and is searched for recursively. Both patterns are treated as plain text
 * rather than regex, and no file counts as a sample. EntryType starts as null behind a
 * null-forgiving default, so callers have to assign it before they use it.
 */
using System.IO;
using SiMon_Common.Packages.Enums;

namespace SiMon_Common.Packages.Models;

public class PackageContentExportInformation
{
    public bool IsExportType { get; set; } = true;
    public PackageContentType PackageContentType { get; set; }
    public string DirectoryName { get; set; } = string.Empty;
    public Type EntryType { get; set; } = null!;
    public bool SearchRecursively { get; set; } = true;
    public bool StartPatternIsRegex { get; set; } = false;
    public string StartPattern { get; set; } = string.Empty;
    public bool EndPatternIsRegex { get; set; } = false;
    public string EndPattern { get; set; } = string.Empty;
    public bool CopyCompletely { get; set; } = false;
    public bool TrimFirstContentLine { get; set; } = false;
    public string FileFilter { get; set; } = string.Empty;
    public bool ApplyXamlReplaceFixes { get; set; } = false;
    public Func<FileInfo, bool> IsSampleItem { get; set; } = _ => false;
    public bool CanHaveSamples { get; set; } = false;
}
