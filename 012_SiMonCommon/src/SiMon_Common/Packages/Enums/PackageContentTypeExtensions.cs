/*
 * Builds lowercase "type/extension" description strings from a content type or from an existing
 * description string, and forwards content lookups for a type to CollectionLocator. Extensions are
 * trimmed and lose one leading dot, and "no-subtype" is used when nothing remains.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Utility;
using System.Collections.Generic;

namespace SiMon_Common.Packages.Enums;

public static class PackageContentTypeExtensions
{
    private const string _DefaultSubType = "no-subtype";

    public static string GetContentTypeDescription(this PackageContentType contentType, string extension)
    {
        string fixedExtension = FixExtension(extension);

        return $"{contentType}/{fixedExtension}".ToLowerInvariant();
    }

    public static string GetContentTypeDescription(this string contentTypeDescription, string extension)
    {
        string fixedExtension = FixExtension(extension);

        return $"{contentTypeDescription}/{fixedExtension}".ToLowerInvariant();
    }

    /// <summary>
    /// Examples: " .PNG " becomes "PNG", which the caller then lowercases. "." and "  " become
    /// "no-subtype". "..png" becomes ".png", because only one dot is removed.
    /// </summary>
    private static string FixExtension(string extension)
    {
        string currentExtension = extension.Trim();

        if (string.IsNullOrWhiteSpace(currentExtension))
            return _DefaultSubType;

        if (currentExtension.StartsWith('.'))
            currentExtension = currentExtension[1..];

        if (string.IsNullOrWhiteSpace(currentExtension))
            return _DefaultSubType;

        return currentExtension;
    }

    public static IEnumerable<PMEntryBase> GetContent(this PackageContentType contentType, clsPaketBeschreibung infoItem)
        => CollectionLocator.GetContent(infoItem, contentType);

    public static IEnumerable<TEntry> GetContent<TEntry>(this PackageContentType contentType, clsPaketBeschreibung infoItem)
        where TEntry : PMEntryBase
        => CollectionLocator.GetContent<TEntry>(infoItem, contentType);
}
