/*
 * Collects everything that goes into one package export: name, version, dependencies, markdown
 * files, macros, templates, schemas, resource texts, editor pages and images. Callers fill it step
 * by step through the Set and Add methods. The list-based Add methods skip null or empty input and
 * append, so adding the same item twice stores it twice. The dictionary-based ones are keyed by
 * package name or file name and keep the last value written, so a later call for the same key
 * replaces the earlier one. Version and description start as "0.0" and "Initial package creation"
 * until SetPackageVersion changes them.
 */
using SiMon_Classes;
using SiMon_Common.Models;
using PelroVan.WPF.MacroEditorV2.Models;

namespace SiMon_Common.Packages.Models;

public class PackageExportContainer
{
    public string PackageName { get; private set; } = "";
    /// <summary>
    /// Keyed by package name with the default case-sensitive string comparer, so "Core" and "core"
    /// stay separate dependencies.
    /// </summary>
    public Dictionary<string, PMdependencyEntry> Dependencies { get; } = new();
    public string PackageVersion { get; private set; } = "0.0";
    public string PackageVersionDescription { get; private set; } = "Initial package creation";
    public List<PackageItem<MarkdownEntry>> MarkdownFiles { get; } = new();
    public List<PackageItem<clsMacro>> Macros { get; } = new();
    public List<PackageItem<clsMacroVorlage>> MacroTemplates { get; } = new();
    public List<PackageItem<clsSchemaXAML>> XamlSchemas { get; } = new();
    public List<PackageItem<clsSchemaXAML>> XamarinSchemas { get; } = new();
    public List<PackageItem<clsSchemaXAML>> AvaloniaSchemas { get; } = new();
    /// <summary>
    /// Maps a file name to its resource text, and the same layout holds for the four resource
    /// dictionaries that follow. Adding a name that is already present replaces its text.
    /// </summary>
    public Dictionary<string, string> CommonMacroCodeFiles { get; } = new();
    public Dictionary<string, string> XamlResourceFiles { get; } = new();
    public Dictionary<string, string> XamarinResourceFiles { get; } = new();
    public Dictionary<string, string> AvaloniaResourceFiles { get; } = new();
    public Dictionary<string, string> AvaloniaStylesFiles { get; } = new();
    public List<EditorPage> MacroEditorPages { get; } = new();
    public List<clsBilder> Images { get; } = new();


    /// <summary>
    /// Adds a dependency or replaces the existing one. For example, AddDependency("Core", "1.0")
    /// followed by AddDependency("Core", "2.0") leaves one entry with version "2.0".
    /// </summary>
    public void AddDependency(string packageName, string packageVersion)
    {
        var dep = new PMdependencyEntry { package = packageName, version = packageVersion };
        if (!Dependencies.TryAdd(packageName, dep))
        {
            Dependencies[packageName] = dep;
        }
    }

    /// <summary>
    /// Merges the entries under their own package names, and later entries win over both earlier
    /// ones and ones already stored. Null or empty input changes nothing. An entry whose package is
    /// null would make TryAdd throw.
    /// </summary>
    public void AddDependencies(IEnumerable<PMdependencyEntry>? dependencies)
    {
        if (dependencies == null || !dependencies.Any()) return;

        foreach (var dep in dependencies)
        {
            string key = dep.package;
            if (!Dependencies.TryAdd(key, dep))
            {
                Dependencies[key] = dep;
            }
        }
    }

    public void SetPackageName(string packageName)
    {
        PackageName = packageName;
    }

    /// <summary>
    /// A null description keeps the description set earlier, so only the version changes.
    /// </summary>
    public void SetPackageVersion(string packageVersion, string? versionDescription = null)
    {
        PackageVersion = packageVersion;
        if(versionDescription is not null)
            PackageVersionDescription = versionDescription;
    }

    /// <summary>
    /// Null or empty input returns early. Otherwise every item is appended without any duplicate
    /// check. Any() enumerates the sequence before AddRange enumerates it again.
    /// </summary>
    public void AddMarkdowns(IEnumerable<PackageItem<MarkdownEntry>>? items)
    {
        if (items == null || !items.Any()) return;
        MarkdownFiles.AddRange(items);
    }

    public void AddMacros(IEnumerable<PackageItem<clsMacro>>? items)
    {
        if (items == null || !items.Any()) return;
        Macros.AddRange(items);
    }

    public void AddMacroTemplates(IEnumerable<PackageItem<clsMacroVorlage>>? items)
    {
        if (items == null || !items.Any()) return;
        MacroTemplates.AddRange(items);
    }

    public void AddXamlSchemas(IEnumerable<PackageItem<clsSchemaXAML>>? items)
    {
        if (items == null || !items.Any()) return;
        XamlSchemas.AddRange(items);
    }

    /// <summary>
    /// Adds a single Avalonia schema and ignores null. The plural form below appends a whole
    /// sequence.
    /// </summary>
    public void AddAvaloniaSchema(PackageItem<clsSchemaXAML>? item)
    {
        if (item == null) return;
        AvaloniaSchemas.Add(item);
    }
    public void AddAvaloniaSchemas(IEnumerable<PackageItem<clsSchemaXAML>>? items)
    {
        if (items == null || !items.Any()) return;
        AvaloniaSchemas.AddRange(items);
    }

    public void AddXamarinSchemas(IEnumerable<PackageItem<clsSchemaXAML>>? items)
    {
        if (items == null || !items.Any()) return;
        XamarinSchemas.AddRange(items);
    }

    /// <summary>
    /// Stores the code text under its file name, and a second call with the same name overwrites
    /// the first.
    /// </summary>
    public void AddCommonMacroCode(string filename, string resourceValue)
    {
        if (!CommonMacroCodeFiles.TryAdd(filename, resourceValue))
        {
            CommonMacroCodeFiles[filename] = resourceValue;
        }
    }

    public void AddXamlResource(string filename, string resourceValue)
    {
        if (!XamlResourceFiles.TryAdd(filename, resourceValue))
        {
            XamlResourceFiles[filename] = resourceValue;
        }
    }

    public void AddXamarinResource(string filename, string resourceValue)
    {
        if (!XamarinResourceFiles.TryAdd(filename, resourceValue))
        {
            XamarinResourceFiles[filename] = resourceValue;
        }
    }
    
    public void AddAvaloniaResource(string filename, string resourceValue)
    {
        if (!AvaloniaResourceFiles.TryAdd(filename, resourceValue))
        {
            AvaloniaResourceFiles[filename] = resourceValue;
        }
    }
    
    public void AddAvaloniaStyle(string filename, string resourceValue)
    {
        if (!AvaloniaStylesFiles.TryAdd(filename, resourceValue))
        {
            AvaloniaStylesFiles[filename] = resourceValue;
        }
    }

    /// <summary>
    /// Ignores a null page. Pages are appended in call order with no duplicate check.
    /// </summary>
    public void AddMacroEditorPage(EditorPage? page)
    {
        if (page is null) return;
        MacroEditorPages.Add(page);
    }

    /// <summary>
    /// Ignores a null image, and otherwise appends it in call order with no duplicate check.
    /// </summary>
    public void AddImage(clsBilder? image)
    {
        if (image is null) return;
        Images.Add(image);
    }
}
