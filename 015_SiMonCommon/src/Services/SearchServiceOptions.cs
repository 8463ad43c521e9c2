/*
 * Settings for one search: the text or pattern, case sensitivity and regex mode.
 */
namespace SiMon_Common.Services;

public class SearchServiceOptions
{
    public string SearchString { get; set; } = string.Empty;

    public bool CaseSensitive { get; set; } = false;

    public bool SearchStringIsRegex { get; set; } = false;
}
