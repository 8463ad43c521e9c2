/*
 * Builds the body of the "avalonia.dictionary.styles" template: one StyleInclude line for each
 * dependency package, pointing at its ProjectHelper/Styles.axaml, then one line for each local
 * style dictionary. The Add methods only collect entries, and BeforeBuild writes the finished
 * block into $file-content$. When a SiMon root has been set, each dependency's Styles.axaml is
 * looked up through the content locator under the merged-styles content type, and a missing file
 * turns its line into an XML comment. Without a root, every dependency line is written active.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.Interfaces.Templates;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Enums;

namespace SiMon_Common.Packages.FileBuilder;

public class AvaloniaMergedStylesDictionary : AbstractTemplateFileBuilder<AvaloniaMergedStylesDictionary>
{
    private readonly IPackageProjectLocationManager _ContentLocator;
    private readonly List<ProjectDependency> _ProjectDependencies = new();
    private readonly List<ResourceReference> _GlobalStylesDictionary = new();

    public AvaloniaMergedStylesDictionary(IPackageProjectLocationManager contentLocator, ITemplateProviderFactory templateProviderFactory, IExtendedLogger logger) :
        base(templateProviderFactory, logger)
    {
        _ContentLocator = contentLocator;
    }

    protected override string GetTemplatesIdentifier() => "avalonia.dictionary.styles";

    protected override void BeforeBuild()
    {
        BuildReferences();
    }

    public AvaloniaMergedStylesDictionary AddProjectDependency(ProjectDependency references)
    {
        _ProjectDependencies.Add(references);
        return this;
    }

    public AvaloniaMergedStylesDictionary AddProjectDependencies(IEnumerable<ProjectDependency> references)
    {
        _ProjectDependencies.AddRange(references);
        return this;
    }

    public AvaloniaMergedStylesDictionary AddGlobalStyleDictionary(ResourceReference reference)
    {
        _GlobalStylesDictionary.Add(reference);
        return this;
    }

    public AvaloniaMergedStylesDictionary AddGlobalStylesDictionaries(IEnumerable<ResourceReference> references)
    {
        _GlobalStylesDictionary.AddRange(references);
        return this;
    }

    private void BuildReferences()
    {
        const string refFormat = "<StyleInclude Source=\"avares://{0}/{1}\" />";

        var cacheSlotName = "ProjectHelper";
        var resFileName = GetFileName();

        var exampleRef = string.Format(refFormat, "<Namespace>", "<Relative-Path>");

        var builder = new StringBuilder();

        // Header and local lines are indented with Tab(), while the dependency lines below use
        // AppendTabs(2).
        builder.Tab().AppendLine();
        builder.Tab().AppendXmlComment("This file contains references to all relevant style files").AppendLine();
        builder.Tab().AppendXmlComment("To add references, use the following syntax:").AppendLine();
        builder.Tab().AppendXmlComment(exampleRef).AppendLine();
        builder.Tab().AppendLine();
        builder.Tab().AppendXmlComment("References are commented out if the file did not exist at the time of the creation:").AppendLine();
        builder.Tab().AppendLine();
        builder.Tab().AppendXmlComment("References to dependency projects:").AppendLine();
        builder.Tab().AppendLine();

        foreach (var dependency in _ProjectDependencies)
        {
            var refPkg = dependency.DependencyPackageName;
            var refFix = refPkg;
            // The suffix rule matches the resources dictionary: "Foo" becomes "Foo.Avalonia" in
            // the URI, while the existence check still receives "Foo".
            if (!refFix.EndsWith("Avalonia"))
                refFix = refPkg + ".Avalonia";
            var refSubPath = Path.Combine(cacheSlotName, resFileName);
            // Forward slashes are needed inside the avares URI, which gives
            // "ProjectHelper/Styles.axaml" whatever the platform separator is.
            refSubPath = refSubPath.ReplacePathSeparators("/");

            var asComment = false;
            if (SimonRootHasBeenSet)
            {
                var exists = ResourceFileExists(refPkg);
                if (!exists)
                    asComment = true;
            }

            builder.AppendTabs(2);
            var ref0 = string.Format(refFormat, refFix, refSubPath);
            AddReference(ref0, asComment);
            builder.AppendLine();
        }

        builder.Tab().AppendLine();
        builder.Tab().AppendXmlComment("References to local resource dictionaries:").AppendLine();
        builder.Tab().AppendLine();

        // Local style dictionaries are written with the prefix in the assembly slot, are never
        // checked on disk and are always active.
        foreach ((string prefix, string path) in _GlobalStylesDictionary)
        {
            builder.Tab().AppendFormat(refFormat, prefix, path).AppendLine();
        }

        builder.Tab().AppendLine();

        SetFileContent(builder.ToString());
        return;

        // Captures builder so that commented and active dependency lines land in the same block.
        StringBuilder AddReference(string reference, bool asComment) => asComment ? builder.AppendXmlComment(reference) : builder.Append(reference);
    }

    /// <summary>
    /// Resolves the package's merged-styles content directory under SimonRoot with the fixed
    /// argument 2, appends Styles.axaml and checks the disk, tracing the path when the file is
    /// missing.
    /// </summary>
    private bool ResourceFileExists(string packageName)
    {
        var simonRoot = this.SimonRoot;
        var pkgContentPath = _ContentLocator.GetPackageContentDirectory(simonRoot, PackageContentType.AvaloniaMergedStyles, packageName, 2);
        var resFileName = GetFileName();
        var pkgResFilePath = Path.Combine(pkgContentPath, resFileName);
        var exists = File.Exists(pkgResFilePath);
        if (!exists)
        {
            Trace.TraceInformation("Commenting out style reference for dependency project {0}, because file does not exist: {1}", packageName, pkgResFilePath);
            return false;
        }

        return true;
    }

    private static string GetFileName() => "Styles" + "." + "axaml";

    public AvaloniaMergedStylesDictionary SetFileContent(string value) => SetVariable("$file-content$", value, matchCase: false);
}
