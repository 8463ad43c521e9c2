namespace SiMon_Common.Models;

/// <summary>
/// A markdown page of a package; pages whose file name starts with '_' are hidden from the user.
/// </summary>
public class MarkdownEntry
{
    public string FileName { get; set; } = string.Empty;
    public string Content { get; set; } = string.Empty;
    public bool IsVisibleToUser { get; set; }
}
