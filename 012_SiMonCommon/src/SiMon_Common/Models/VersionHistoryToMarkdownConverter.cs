using SiMon_Classes;
using SiMon_Common.Packages.Models;
using SiMon_Common.Utility;

namespace SiMon_Common.Models;

/// <summary>
/// provides methods to convert a version history object to markdown.
/// </summary>
public static class VersionHistoryToMarkdownConverter
{
    /// <summary>
    /// converts an installed package version history to markdown.
    /// </summary>
    /// <param name="package">the package to convert.</param>
    /// <returns>a markdown representation of the version history.</returns>
    public static string VersionHistoryToMarkdown(this InstalledPackage package)
    {
        // A package without install info yields an empty string rather than a document; a missing
        // name renders the title with an empty package name.
        return package.InstallInfo?.VersionHistory.ToMarkdown(package.PackageName ?? string.Empty) ?? string.Empty;
    }

    /// <summary>
    /// converts a container version history to markdown.
    /// </summary>
    /// <param name="container">the container to convert.</param>
    /// <returns>a markdown representation of the version history.</returns>
    public static string VersionHistoryToMarkdown(this PackageImportContainer container)
    {
        return container.PackageInfo.VersionHistoryToMarkdown();
    }

    /// <summary>
    /// converts a package version history to markdown.
    /// </summary>
    /// <param name="package">the package to convert.</param>
    /// <returns>a markdown representation of the version history.</returns>
    public static string VersionHistoryToMarkdown(this clsPaketBeschreibung package)
    {
        return package.VersionHistory.ToMarkdown(package.PaketName);
    }

    /// <summary>
    /// Versions are listed newest first; each comment becomes a bullet with surrounding whitespace
    /// and one leading apostrophe removed, so "  ' fixed crash " renders as " - fixed crash".
    /// </summary>
    private static string ToMarkdown(this IEnumerable<PMVersionHistory> history, string packageName)
    {
        var ordered = history.OrderByDescending(x => x.Version);
        var doc = new MarkdownBuilder();
        doc.AddHeader($"Package history for package {packageName}");
        foreach (var item in ordered)
        {
            doc.AddHeader($"Version {item.Version}", 3);
            foreach (var comment in item.Comments)
            {
                var trimmed = comment.Trim();
                if (trimmed.StartsWith('\''))
                {
                    // Only one leading apostrophe is stripped; the text after it is trimmed again
                    // so the bullet does not start with a space.
                    trimmed = trimmed[1..].Trim();
                }

                doc.Append(" - ").AppendLine(trimmed);
            }

            // The blank line ends the bullet list before the separator, so the separator is not
            // read as part of the last item.
            doc.AppendLine(string.Empty);
            doc.AddSeparator();
        }

        return doc.Build().Content;
    }
}
