/*
 * String constants that tie package generation to templates. TemplateIdentifier names the template
 * for each kind of output: library projects, user controls, resource and style dictionaries, and
 * macro code. TemplateKeys picks a section within a template, such as the view or the code-behind
 * of a user control. Variables lists the placeholders inside template text, each wrapped in dollar
 * signs, for values like the root namespace, package name, relative path to the root, project
 * references, dictionaries, file content and meta information.
 */
namespace SiMon_Common.Packages;

public static class TemplateIdentifier
{
    //project
    public const string AvaloniaLibraryProjectFile = "avalonia.project";
    public const string CodeLibraryProjectFile = "codelibrary.project";
    public const string WpfLibraryProjectFile = "wpf.project";

    //usercontrol
    public const string AvaloniaUserControl = "avalonia.usercontrol";
    public const string WpfUserControl = "wpf.usercontrol";

    //dictionary
    public const string AvaloniaResourceDictionary = "avalonia.dictionary.resources";
    public const string AvaloniaMergedResourcesDictionary = "avalonia.dictionary.mergedresources";
    public const string AvaloniaStyleDictionary = "avalonia.dictionary.styles";
    public const string WpfResourceDictionary = "wpf.dictionary.resources";

    //Code
    public const string MacroCode = "codelibrary.macro";
    public const string MacroTemplateCode = "codelibrary.macrotemplate";
    public const string CommonMacroCode = "codelibrary.commonmacrocode";
}

/// <summary>
/// DefaultKey names the single section of a template. User controls use separate view and
/// code-behind keys.
/// </summary>
public static class TemplateKeys
{
    public const string DefaultKey = "template";

    public const string UserControlView = "usercontrol.view";
    public const string UserControlCodeBehind = "usercontrol.codebehind";
}

/// <summary>
/// Each placeholder is a literal token, and the code replaces it as written. Its spelling must
/// match the template text exactly, including the dollar signs and hyphens.
/// </summary>
public static class Variables
{
    public const string RootNamespace = "$rootnamespace$";
    public const string PackageName = "$packagename$";
    public const string RelativePathToSimonRoot = "$relative-path-to-simon-root$";
    public const string ProjectReferences = "$project-references$";
    public const string ResourceDictionaries = "$resource-dictionaries$";
    public const string StyleDictionaries = "$style-dictionaries$";

    public const string DefaultNamespace = "$defaultnamespace$";
    public const string SafeItemRootName = "$safeitemrootname$";
    /// <summary>
    /// Takes the generated content body. MetaInformation takes marker lines such as tags or
    /// descriptions.
    /// </summary>
    public const string FileContent = "$file-content$";
    public const string ClassName = "$class-name$";
    public const string Namespaces = "$namespaces$";
    public const string MetaInformation = "$meta-information$";
}
