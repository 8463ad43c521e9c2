using System.IO;
using SiMon_Classes;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages;

/// <summary>
/// contains information about all export data sets.
/// </summary>
public static class ExportInformationItems
{
    private const string _WpfXamlFileFilter = "*.xaml";
    private const string _AvaloniaXamlFileFilter = "*.axaml";
    /// <summary>
    /// This is the same filter as the WPF one, so a folder search alone cannot tell WPF and Xamarin
    /// files apart; the directory name does that.
    /// </summary>
    private const string _XamarinXamlFileFilter = "*.xaml";
    private const string _VbCodeFileFilter = "*.vb";
    private const string _MarkdownFileFilter = "*.md";

    /// <summary>
    /// creates a dictionary of all available export information, categorized by package content type.
    /// </summary>
    /// <returns>a dictionary mapping each <see cref="PackageContentType"/> to its corresponding export information.</returns>
    public static Dictionary<PackageContentType, PackageContentExportInformation> AsDictionary()
    {
        // Every enum value must have a branch in ForContentType, otherwise building the dictionary
        // throws for the whole set.
        var result = new Dictionary<PackageContentType, PackageContentExportInformation>();
        foreach (var type in Enum.GetValues<PackageContentType>())
        {
            var info = ForContentType(type);
            result.Add(type, info);
        }

        return result;
    }

    /// <summary>
    /// gets the export information for a specific content type.
    /// </summary>
    /// <param name="contentType">the type of package content to retrieve information for.</param>
    /// <returns>a <see cref="PackageContentExportInformation"/> instance for the specified content type.</returns>
    public static PackageContentExportInformation ForContentType(PackageContentType contentType)
    {
        // Adding a value to PackageContentType needs a matching branch here, or both this call and
        // AsDictionary throw InvalidOperationException.
        return contentType switch
        {
            PackageContentType.Macro => ForMacros(),
            PackageContentType.MacroTemplate => ForMacroTemplates(),
            PackageContentType.CommonMacroCode => ForCommonMacroCode(),
            PackageContentType.WpfSchema => ForWpfSchemas(),
            PackageContentType.WpfStyle => ForWpfStyles(),
            PackageContentType.XamarinSchema => ForXamarinSchemas(),
            PackageContentType.XamarinStyle => ForXamarinStyles(),
            PackageContentType.AvaloniaSchema => ForAvaloniaSchemas(),
            PackageContentType.AvaloniaResource => ForAvaloniaResources(),
            PackageContentType.AvaloniaMergedResources => ForAvaloniaMergedResources(),
            PackageContentType.AvaloniaStyle => ForAvaloniaStyles(),
            PackageContentType.AvaloniaMergedStyles => ForAvaloniaMergedStyles(),
            PackageContentType.MacroEditorPage => ForMacroEditorPages(),
            PackageContentType.Image => ForImages(),
            PackageContentType.MarkdownFile => ForMarkdownFiles(),
            _ => throw new InvalidOperationException($"Unsupported content type: {contentType}")
        };
    }

    /// <summary>
    /// creates export information for macro content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.Macro"/>.</returns>
    public static PackageContentExportInformation ForMacros()
    {
        // Macro body lies between the MacroCode implementation line and the next End Sub; the
        // first content line is trimmed, and the same markers are used for templates below.
        return new PackageContentExportInformation
        {
            PackageContentType = PackageContentType.Macro,
            EntryType = typeof(PMmacroEntry),
            DirectoryName = "Macros",
            StartPattern = @"Implements IMacroCode.MacroCode",
            EndPattern = @"End Sub",
            TrimFirstContentLine = true,
            FileFilter = _VbCodeFileFilter
        };
    }

    /// <summary>
    /// creates export information for macro template content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.MacroTemplate"/>.</returns>
    public static PackageContentExportInformation ForMacroTemplates()
    {
        return new PackageContentExportInformation
        {
            PackageContentType = PackageContentType.MacroTemplate,
            EntryType = typeof(PMmacroTemplateEntry),
            DirectoryName = "MacroTemplates",
            StartPattern = @"Implements IMacroCode.MacroCode",
            EndPattern = @"End Sub",
            TrimFirstContentLine = true,
            FileFilter = _VbCodeFileFilter
        };
    }

    /// <summary>
    /// creates export information for common VB macro code.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.CommonMacroCode"/>.</returns>
    public static PackageContentExportInformation ForCommonMacroCode()
    {
        // Common code keeps the whole class from the Public Class line to End Class, and its first
        // line is not trimmed.
        return new PackageContentExportInformation
        {
            PackageContentType = PackageContentType.CommonMacroCode,
            EntryType = typeof(PMallgMacroCodeEntry),
            DirectoryName = "allgMacroCode",
            StartPattern = @"Public Class",
            EndPattern = @"End Class",
            FileFilter = _VbCodeFileFilter
        };
    }
    
    /// <summary>
    /// creates export information for WPF xaml schema content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.WpfSchema"/>.</returns>
    public static PackageContentExportInformation ForWpfSchemas()
    {
        // Schema content is the part inside the outer Grid; files whose names start with "sample_"
        // are treated as samples.
        return new PackageContentExportInformation
        {
            PackageContentType = PackageContentType.WpfSchema,
            EntryType = typeof(PMxamlEntry),
            DirectoryName = "XAMLS",
            StartPattern = @"<Grid>",
            EndPattern = @"</Grid>",
            FileFilter = _WpfXamlFileFilter,
            ApplyXamlReplaceFixes = true,
            CanHaveSamples = true,
            IsSampleItem = CheckForSampleBasedOnFileName
        };
    }

    /// <summary>
    /// creates export information for wpf xaml style content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.WpfStyle"/>.</returns>
    public static PackageContentExportInformation ForWpfStyles()
    {
        // The start marker is a bare ">", so content begins after the first closing bracket, which
        // is the end of the opening tag, and runs to the closing ResourceDictionary.
        return new PackageContentExportInformation
        {
            PackageContentType = PackageContentType.WpfStyle,
            EntryType = typeof(PMxamlStyleEntry),
            DirectoryName = "XAMLstyles",
            StartPattern = @">",
            EndPattern = @"</ResourceDictionary>",
            FileFilter = _WpfXamlFileFilter,
            ApplyXamlReplaceFixes = true
        };
    }

    /// <summary>
    /// creates export information for Avalonia xaml schema content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.AvaloniaSchema"/>.</returns>
    public static PackageContentExportInformation ForAvaloniaSchemas()
    {
        return new PackageContentExportInformation
        {
            PackageContentType = PackageContentType.AvaloniaSchema,
            EntryType = typeof(PMAvaloniaSchemaEntry),
            DirectoryName = "AvaloniaXamls",
            StartPattern = @"<Grid>",
            EndPattern = @"</Grid>",
            FileFilter = _AvaloniaXamlFileFilter,
            ApplyXamlReplaceFixes = true,
            CanHaveSamples = true,
            IsSampleItem = CheckForSampleBasedOnFileName
        };
    }

    /// <summary>
    /// creates export information for Avalonia xaml style content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.AvaloniaStyle"/>.</returns>
    public static PackageContentExportInformation ForAvaloniaStyles()
    {
        // The start marker is a regular expression, so the placeholder comment matches with any
        // spacing around its text; the end marker is matched as plain text.
        return new PackageContentExportInformation
        {
            PackageContentType = PackageContentType.AvaloniaStyle,
            EntryType = typeof(PMAvaloniaStyleEntry),
            DirectoryName = "AvaloniaStyles",
            StartPattern = @"<!--\s*add styles here\s*-->",
            StartPatternIsRegex = true,
            EndPattern = @"</Styles>",
            FileFilter = _AvaloniaXamlFileFilter,
            ApplyXamlReplaceFixes = true
        };
    }

    /// <summary>
    /// creates export information for Avalonia merged styles content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.AvaloniaMergedStyles"/>.</returns>
    public static PackageContentExportInformation ForAvaloniaMergedStyles()
    {
        // This entry is marked as not exported; it shares the entry type of the Avalonia styles
        // but points at the ProjectHelper folder, and its start and end markers are only
        // descriptive text.
        return new PackageContentExportInformation
        {
            IsExportType = false,
            PackageContentType = PackageContentType.AvaloniaMergedStyles,
            EntryType = typeof(PMAvaloniaStyleEntry),
            DirectoryName = "ProjectHelper",
            StartPattern = "this type has no start pattern",
            EndPattern = "this type has no start pattern",
            FileFilter = _AvaloniaXamlFileFilter
        };
    }

    /// <summary>
    /// creates export information for Avalonia xaml resource content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.AvaloniaResource"/>.</returns>
    public static PackageContentExportInformation ForAvaloniaResources()
    {
        // Like the styles, the start marker is a regex over the placeholder comment, with the
        // resources running up to the closing ResourceDictionary.
        return new PackageContentExportInformation
        {
            PackageContentType = PackageContentType.AvaloniaResource,
            EntryType = typeof(PMAvaloniaResourceEntry),
            DirectoryName = "AvaloniaResources",
            StartPattern = @"<!--\s*add resources here\s*-->",
            StartPatternIsRegex = true,
            EndPattern = @"</ResourceDictionary>",
            FileFilter = _AvaloniaXamlFileFilter,
            ApplyXamlReplaceFixes = true
        };
    }

    /// <summary>
    /// creates export information for Avalonia merged resources content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.AvaloniaMergedResources"/>.</returns>
    public static PackageContentExportInformation ForAvaloniaMergedResources()
    {
        // Marked as not exported, this entry shares the resource entry type and the ProjectHelper
        // folder with the merged styles entry.
        return new PackageContentExportInformation
        {
            IsExportType = false,
            PackageContentType = PackageContentType.AvaloniaMergedResources,
            EntryType = typeof(PMAvaloniaResourceEntry),
            DirectoryName = "ProjectHelper",
            StartPattern = "this type has no start pattern",
            EndPattern = "this type has no start pattern",
            FileFilter = _AvaloniaXamlFileFilter
        };
    }

    /// <summary>
    /// creates export information for Xamarin xaml schema content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.XamarinSchema"/>.</returns>
    public static PackageContentExportInformation ForXamarinSchemas()
    {
        // Xamarin schema content lies inside ContentView.Content, and "sample_" files count as
        // samples just as for the WPF and Avalonia schemas.
        return new PackageContentExportInformation
        {
            PackageContentType = PackageContentType.XamarinSchema,
            EntryType = typeof(PMxamarinEntry),
            DirectoryName = "XAMARIN",
            StartPattern = @"<ContentView.Content>",
            EndPattern = @"</ContentView.Content>",
            FileFilter = _XamarinXamlFileFilter,
            ApplyXamlReplaceFixes = true,
            CanHaveSamples = true,
            IsSampleItem = CheckForSampleBasedOnFileName
        };
    }

    /// <summary>
    /// creates export information for Xamarin xaml style content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.XamarinStyle"/>.</returns>
    public static PackageContentExportInformation ForXamarinStyles()
    {
        return new PackageContentExportInformation
        {
            PackageContentType = PackageContentType.XamarinStyle,
            EntryType = typeof(PMxamarinStyleEntry),
            DirectoryName = "XAMARINstyles",
            StartPattern = @">",
            EndPattern = @"</ResourceDictionary>",
            FileFilter = _XamarinXamlFileFilter,
            ApplyXamlReplaceFixes = true
        };
    }

    /// <summary>
    /// creates export information for macro editor page content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.MacroEditorPage"/>.</returns>
    public static PackageContentExportInformation ForMacroEditorPages()
    {
        // Macro editor pages are copied whole, with no markers and no file filter set here.
        return new PackageContentExportInformation
        {
            PackageContentType = PackageContentType.MacroEditorPage,
            EntryType = typeof(PMmacroEditorPageEntry),
            DirectoryName = "MacroEditorPages",
            CopyCompletely = true
        };
    }

    /// <summary>
    /// creates export information for image content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.Image"/>.</returns>
    public static PackageContentExportInformation ForImages()
    {
        // Images are copied whole, with no markers and no file filter set here.
        return new PackageContentExportInformation
        {
            PackageContentType = PackageContentType.Image,
            EntryType = typeof(PMimageEntry),
            DirectoryName = "Images",
            CopyCompletely = true
        };
    }

    /// <summary>
    /// creates export information for markdown file content.
    /// </summary>
    /// <returns>the export information for <see cref="PackageContentType.MarkdownFile"/>.</returns>
    public static PackageContentExportInformation ForMarkdownFiles()
    {
        // Markdown files are copied whole but, unlike images and editor pages, only files matching
        // "*.md" are picked up.
        return new PackageContentExportInformation
        {
            PackageContentType = PackageContentType.MarkdownFile,
            EntryType = typeof(PMMarkdownEntry),
            DirectoryName = "Markdown",
            FileFilter = _MarkdownFileFilter,
            CopyCompletely = true
        };
    }

    private static bool CheckForSampleBasedOnFileName(FileInfo fileInfo)
    {
        // The prefix check is case-sensitive and applies to the name including its extension, so
        // "Sample_x.xaml" does not count as a sample.
        return fileInfo.Name.StartsWithInvariant("sample_");
    }
}
