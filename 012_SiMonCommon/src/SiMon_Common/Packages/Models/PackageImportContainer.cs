/*
 * Collects everything loaded for one imported package: the package description, its dependencies
 * keyed by package name, and one list of loading results per kind of content such as macros,
 * schemas, resources, styles, editor pages and images. The constructor reads name, version and
 * dependencies from the description, so a null description throws a NullReferenceException there.
 */
using SiMon_Classes;
using SiMon_Common.Models;

namespace SiMon_Common.Packages.Models;

/// <summary>
/// The debugger shows name and version, for example "core - v1.2".
/// </summary>
[System.Diagnostics.DebuggerDisplay("{PackageName} - v{PackageVersion}")]
public class PackageImportContainer
{
    public PackageImportContainer(clsPaketBeschreibung packageInfo)
    {
        PackageInfo = packageInfo;
        AddDependencies(packageInfo.dependencies);
        SetPackageName(packageInfo.PaketName);
        SetPackageVersion(packageInfo.Version);
    }

    public clsPaketBeschreibung PackageInfo { get; }

    public string PackageName { get; private set; } = string.Empty;

    public Dictionary<string, PMdependencyEntry> Dependencies { get; } = new();
    /// <summary>
    /// The constructor always overwrites this default with the description's version.
    /// </summary>
    public string PackageVersion { get; private set; } = "0.0";
    public string PackageVersionDescription { get; set; } = string.Empty;

    public List<LoadingResult<PMMarkdownEntry, MarkdownEntry>> MarkdownFiles { get; } = [];
    public List<LoadingResult<PMmacroEntry, clsMacro>> Macros { get; } = [];
    public List<LoadingResult<PMmacroTemplateEntry, clsMacroVorlage>> MacroTemplates { get; } = [];

    public List<LoadingResult<PMxamlEntry, clsSchemaXAML>> WpfSchemas { get; } = [];
    public List<LoadingResult<PMxamarinEntry, clsSchemaXAML>> XamarinSchemas { get; } = [];
    public List<LoadingResult<PMAvaloniaSchemaEntry, clsSchemaXAML>> AvaloniaSchemas { get; } = [];

    public List<LoadingResult<PMallgMacroCodeEntry, clsCommonMacroCode>> CommonMacroCode { get; } = [];



    public List<LoadingResult<PMxamlStyleEntry, clsSchemaXAML>> WpfResources { get; } = [];
    public List<LoadingResult<PMxamarinStyleEntry, clsSchemaXAML>> XamarinResources { get; } = [];
    public List<LoadingResult<PMAvaloniaResourceEntry, clsSchemaXAML>> AvaloniaResources { get; } = [];

    public List<LoadingResult<PMAvaloniaStyleEntry, clsSchemaXAML>> AvaloniaStyles { get; } = [];

    public List<LoadingResult<PMmacroEditorPageEntry, PelroVan.WPF.MacroEditorV2.Models.EditorPageExport>> MacroEditorPages { get; } = [];

    public List<LoadingResult<PMimageEntry, clsBilder>> Images { get; } = [];

    /// <summary>
    /// A dependency on a package already listed replaces the earlier entry, so the last version
    /// given for a name wins.
    /// </summary>
    public void AddDependency(string packageName, string packageVersion)
    {
        var entry = new PMdependencyEntry
        {
            package = packageName,
            version = packageVersion
        };

        if (!Dependencies.TryAdd(packageName, entry))
        {
            Dependencies[packageName] = entry;
        }
    }
    public void AddDependencies(List<PMdependencyEntry> dependencies)
    {
        // A null or empty list is ignored and leaves the existing dependencies untouched.
        if (dependencies is null || dependencies.Count == 0)
            return;

        foreach (var item in dependencies)
        {
            // Entries are keyed by their package field, so two entries for the same package leave
            // only the later one.
            string language = item.package;
            if (!Dependencies.TryAdd(language, item))
            {
                Dependencies[language] = item;
            }
        }
    }
    public void SetPackageName(string packageName)
    {
        PackageName = packageName;
    }
    public void SetPackageVersion(string packageVersion, string? versionDescription = null)
    {
        PackageVersion = packageVersion;
        // A null description keeps the one set earlier, so changing only the version does not
        // clear it.
        if (versionDescription is not null)
            PackageVersionDescription = versionDescription;
    }
}
