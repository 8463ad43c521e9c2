/*
 * Builds the body of the "avalonia.dictionary.mergedresources" template: one ResourceInclude line
 * for each dependency package, pointing at that package's ProjectHelper/Resources.axaml, then one
 * line for each local resource dictionary. The Add methods only collect dependencies and
 * dictionaries; BeforeBuild turns them into a single text block and stores it in $file-content$.
 * When a SiMon root has been set, each dependency's Resources.axaml is looked up through the
 * content locator, and a missing file makes its line an XML comment. Without a root, no check is
 * made and every dependency line is written active.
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

public class AvaloniaMergedResourcesDictionary : AbstractTemplateFileBuilder<AvaloniaMergedResourcesDictionary>
{
    private readonly IPackageProjectLocationManager _ContentLocator;
    private readonly List<ProjectDependency> _ProjectDependencies = new();
    private readonly List<ResourceReference> _GlobalResourceDictionaries = new();

    public AvaloniaMergedResourcesDictionary(IPackageProjectLocationManager contentLocator, ITemplateProviderFactory templateProviderFactory, IExtendedLogger logger) :
        base(templateProviderFactory, logger)
    {
        _ContentLocator = contentLocator;
    }

    protected override string GetTemplatesIdentifier() => "avalonia.dictionary.mergedresources";

    protected override void BeforeBuild()
    {
        BuildReferences();
    }

    /// <summary>
    /// Adding the same dependency twice produces two identical include lines; nothing removes
    /// duplicates.
    /// </summary>
    public AvaloniaMergedResourcesDictionary AddProjectDependency(ProjectDependency references)
    {
        _ProjectDependencies.Add(references);
        return this;
    }

    public AvaloniaMergedResourcesDictionary AddProjectDependencies(IEnumerable<ProjectDependency> references)
    {
        _ProjectDependencies.AddRange(references);
        return this;
    }

    public AvaloniaMergedResourcesDictionary AddGlobalResourceDictionary(ResourceReference reference)
    {
        _GlobalResourceDictionaries.Add(reference);
        return this;
    }

    public AvaloniaMergedResourcesDictionary AddGlobalResourceDictionaries(IEnumerable<ResourceReference> references)
    {
        _GlobalResourceDictionaries.AddRange(references);
        return this;
    }

    private void BuildReferences()
    {
        const string refFormat = "<ResourceInclude Source=\"avares://{0}/{1}\" />";

        var cacheSlotName = "ProjectHelper";
        var resFileName = GetFileName();

        var exampleRef = string.Format(refFormat, "<Namespace>", "<Relative-Path>");

        var builder = new StringBuilder();

        builder.AppendTabs(2).AppendLine();
        builder.AppendTabs(2).AppendXmlComment("This file contains references to all relevant reference files").AppendLine();
        builder.AppendTabs(2).AppendXmlComment("To add references, use the following syntax:").AppendLine();
        builder.AppendTabs(2).AppendXmlComment(exampleRef).AppendLine();
        builder.AppendTabs(2).AppendLine();
        builder.AppendTabs(2).AppendXmlComment("References are commented out if the file did not exist at the time of the creation:").AppendLine();
        builder.AppendTabs(2).AppendLine();
        builder.AppendTabs(2).AppendXmlComment("References to dependency projects:").AppendLine();
        builder.AppendTabs(2).AppendLine();

        foreach (var dependency in _ProjectDependencies)
        {
            var refPkg = dependency.DependencyPackageName;
            var refFix = refPkg;
            // Package "Foo" becomes the assembly name "Foo.Avalonia", and "Foo.Avalonia" stays as
            // it is; only the URI gets the suffix, because the existence check below is passed the
            // unsuffixed refPkg.
            if (!refFix.EndsWith("Avalonia"))
                refFix = refPkg + ".Avalonia";
            var refSubPath = Path.Combine(cacheSlotName, resFileName);
            // Path.Combine uses the platform separator, so it is replaced with '/' to give
            // "ProjectHelper/Resources.axaml" as an avares URI path; this value is the same on
            // every iteration.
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

        builder.AppendTabs(2).AppendLine();
        builder.AppendTabs(2).AppendXmlComment("References to local resource dictionaries:").AppendLine();
        builder.AppendTabs(2).AppendLine();

        // Local dictionaries are deconstructed into a prefix, which fills the assembly slot of the
        // URI, and a path. They are never checked on disk and are always written active.
        foreach ((string prefix, string path) in _GlobalResourceDictionaries)
        {
            builder.AppendTabs(2).AppendFormat(refFormat, prefix, path).AppendLine();
        }

        builder.AppendTabs(2).AppendLine();

        SetFileContent(builder.ToString());
        return;

        // The local function captures builder, so each dependency line is appended to the same
        // StringBuilder as the rest of the block, either as an XML comment or as plain text.
        StringBuilder AddReference(string reference, bool asComment) => asComment ? builder.AppendXmlComment(reference) : builder.Append(reference);
    }

    /// <summary>
    /// Asks the locator for the package's merged-resources content directory under SimonRoot,
    /// passing the fixed argument 2, then appends Resources.axaml and checks the disk. A miss is
    /// traced so the log shows why the reference was commented out.
    /// </summary>
    private bool ResourceFileExists(string packageName)
    {
        var simonRoot = this.SimonRoot;
        var pkgContentPath = _ContentLocator.GetPackageContentDirectory(simonRoot, PackageContentType.AvaloniaMergedResources, packageName, 2);
        var resFileName = GetFileName();
        var pkgResFilePath = Path.Combine(pkgContentPath, resFileName);
        var exists = File.Exists(pkgResFilePath);
        if (!exists)
        {
            Trace.TraceInformation("Commenting out resource reference for dependency project {0}, because file does not exist: {1}", packageName, pkgResFilePath);
            return false;
        }

        return true;
    }

    /// <summary>
    /// The same file name serves both the URI sub-path and the disk check, keeping the written
    /// reference and the checked file in step.
    /// </summary>
    private static string GetFileName() => "Resources" + "." + "axaml";

    public AvaloniaMergedResourcesDictionary SetFileContent(string value) => SetVariable("$file-content$", value, matchCase: false);
}
