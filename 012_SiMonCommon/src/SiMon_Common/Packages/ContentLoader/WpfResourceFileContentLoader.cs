/*
 * Defines one schema-file loader per UI content type: WPF, Xamarin and Avalonia schemas, resources
 * and styles. Each class sets its PackageContentType, runs the inherited LoadContent and appends
 * the results to the matching list on the import container. Only the Xamarin schema loader changes
 * data, by overriding UpdateTags so the tags passed through it gain both xamarin forms.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.ContentLoader;

public class WpfResourceFileContentLoader(FileContentLoaderServiceManager serviceManager)
    : AbstractSchemaFileContentLoader<PMxamlStyleEntry>(serviceManager)
{
    /// <summary>
    /// Each loader here sets a distinct ContentType; keep it matched to the container list the
    /// loader fills.
    /// </summary>
    public override PackageContentType ContentType { get; } = PackageContentType.WpfStyle;
    
    public override async Task LoadAndAddContent(PackageImportContainer container, ContentLoaderSettings settings)
    {
        var loadedContent = await LoadContent(settings);
        var contentCollection = container.WpfResources;
        
        // Results are appended, so entries already in the container stay in place.
        contentCollection.AddRange(loadedContent);
    }
}

public class WpfSchemaFileContentLoader(FileContentLoaderServiceManager serviceManager)
    : AbstractSchemaFileContentLoader<PMxamlEntry>(serviceManager)
{
    public override PackageContentType ContentType { get; } = PackageContentType.WpfSchema;
    
    public override async Task LoadAndAddContent(PackageImportContainer container, ContentLoaderSettings settings)
    {
        var loadedContent = await LoadContent(settings);
        var contentCollection = container.WpfSchemas;
        
        // Same load-then-append pattern; only the content type and target list differ.
        contentCollection.AddRange(loadedContent);
    }
}

public class XamarinResourceFileContentLoader(FileContentLoaderServiceManager serviceManager)
    : AbstractSchemaFileContentLoader<PMxamarinStyleEntry>(serviceManager)
{
    public override PackageContentType ContentType { get; } = PackageContentType.XamarinStyle;
    
    public override async Task LoadAndAddContent(PackageImportContainer container, ContentLoaderSettings settings)
    {
        var loadedContent = await LoadContent(settings);
        var contentCollection = container.XamarinResources;
        
        contentCollection.AddRange(loadedContent);
    }
}

public class XamarinSchemaFileContentLoader(FileContentLoaderServiceManager serviceManager)
    : AbstractSchemaFileContentLoader<PMxamarinEntry>(serviceManager)
{
    public override PackageContentType ContentType { get; } = PackageContentType.XamarinSchema;
    
    public override async Task LoadAndAddContent(PackageImportContainer container, ContentLoaderSettings settings)
    {
        var loadedContent = await LoadContent(settings);
        var contentCollection = container.XamarinSchemas;
        
        contentCollection.AddRange(loadedContent);
    }

    /// <summary>
    /// The one override in this file that alters loaded data rather than just choosing where it is
    /// stored.
    /// </summary>
    protected override IEnumerable<string> UpdateTags(IEnumerable<string> tags)
        => AssureXamarinTags(tags);

    private static IEnumerable<string> AssureXamarinTags(IEnumerable<string> tags)
    {
        // Matching ignores case under the current culture. For example, ["Xamarin"] already passes
        // this check, so only "#xamarin" is appended, giving ["Xamarin", "#xamarin"].
        if (!tags.Any(x => x.Equals("xamarin", StringComparison.CurrentCultureIgnoreCase)))
            tags = tags.Append("xamarin");
        
        // The hash-prefixed form is checked on its own; a plain xamarin tag does not satisfy it.
        // Empty input therefore ends as ["xamarin", "#xamarin"].
        if (!tags.Any(x => x.Equals("#xamarin", StringComparison.CurrentCultureIgnoreCase)))
            tags = tags.Append("#xamarin");

        // The returned sequence is built lazily with Append, so it enumerates the input tags again
        // each time it is enumerated.
        return tags;
    }
}

/// <summary>
/// Loads Avalonia layouts, resources and styles into their own collections.
/// </summary>
public class AvaloniaSchemaFileContentLoader(FileContentLoaderServiceManager serviceManager)
    : AbstractSchemaFileContentLoader<PMAvaloniaSchemaEntry>(serviceManager)
{
    public override PackageContentType ContentType { get; } = PackageContentType.AvaloniaSchema;

    /// <summary>
    /// Expression-bodied form of the same pattern: it awaits the inherited load, then appends to
    /// AvaloniaSchemas.
    /// </summary>
    public override async Task LoadAndAddContent(PackageImportContainer container, ContentLoaderSettings settings)
        => container.AvaloniaSchemas.AddRange(await LoadContent(settings));
}

public class AvaloniaResourceFileContentLoader(FileContentLoaderServiceManager serviceManager)
    : AbstractSchemaFileContentLoader<PMAvaloniaResourceEntry>(serviceManager)
{
    public override PackageContentType ContentType { get; } = PackageContentType.AvaloniaResource;

    /// <summary>
    /// Fills AvaloniaResources; nothing else differs from the schema loader above.
    /// </summary>
    public override async Task LoadAndAddContent(PackageImportContainer container, ContentLoaderSettings settings)
        => container.AvaloniaResources.AddRange(await LoadContent(settings));
}

public class AvaloniaStyleFileContentLoader(FileContentLoaderServiceManager serviceManager)
    : AbstractSchemaFileContentLoader<PMAvaloniaStyleEntry>(serviceManager)
{
    public override PackageContentType ContentType { get; } = PackageContentType.AvaloniaStyle;

    /// <summary>
    /// Fills AvaloniaStyles, the third of the separate Avalonia collections.
    /// </summary>
    public override async Task LoadAndAddContent(PackageImportContainer container, ContentLoaderSettings settings)
        => container.AvaloniaStyles.AddRange(await LoadContent(settings));
}
