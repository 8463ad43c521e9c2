/*
 * Fills the placeholders of the "wpf.project" templates: root namespace, relative path to the root
 * directory, and package name. Each setter passes its placeholder name and value to the base
 * SetVariable and returns that call's result.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Templates;

namespace SiMon_Common.Packages.FileBuilder;

public class WpfLibraryProjectFile(
    ITemplateProviderFactory templateProviderFactory,
    IExtendedLogger logger)
    : AbstractTemplateFileBuilder<WpfLibraryProjectFile>(templateProviderFactory, logger)
{
    protected override string GetTemplatesIdentifier() => "wpf.project";

    public WpfLibraryProjectFile SetRootNamespace(string value)
        => SetVariable("$rootnamespace$", value);

    public WpfLibraryProjectFile SetRelativePathToSimonRoot(string value)
        => SetVariable("$relative-path-to-simon-root$", value);

    public WpfLibraryProjectFile SetPackageName(string value)
        => SetVariable("$packagename$", value);
}
