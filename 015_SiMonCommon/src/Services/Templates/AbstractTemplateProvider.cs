/*
 * Base for template providers that are looked up by a registration key and read template text from
 * embedded assembly resources. AppliesTo compares keys without regard to case. The
 * GetTemplateResourceContent helpers pass the path segments Resources, Templates, any folders and
 * the file name to the resource reader. FindReplacementVariables collects the $name$ placeholders
 * in a template, and subclasses supply GetTemplateData.
 */
using OneOf;
using SiMon_Classes;
using SiMon_Common.Interfaces.Templates;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using SiMon_Common.Utility;
using System.Text.RegularExpressions;

namespace SiMon_Common.Services.Templates;

public abstract partial class AbstractTemplateProvider : ITemplateProvider
{
    protected const string _DefaultTemplateKey = "data";

    protected IExtendedLogger Logger { get; }

    public string RegistrationKey { get; }

    protected AbstractTemplateProvider(
        IExtendedLogger logger,
        string registrationKey)
    {
        Logger = logger;
        RegistrationKey = registrationKey;
    }

    protected HashSet<string> FindReplacementVariables(string content)
    {
        var variables = new HashSet<string>();

        var matches = ReplacementVariablesRegex().Matches(content);
        foreach (Match match in matches.OfType<Match>())
        {
            if (!match.Success)
            {
                continue;
            }

            // Group 1 spans the whole match, so each stored name keeps its dollar signs, as in
            // $user$. The set drops exact repeats but keeps names that differ only in case.
            var cleanedVariable = match.Groups[1].Value;

            variables.Add(cleanedVariable);
        }

        return variables;
    }

    protected static string GetTemplateResourceContent<TAssembly>(string fileName) =>
        AssemblyResourceDataProvider.GetResourceContent<TAssembly>(BuildPath(fileName));

    protected static string GetTemplateResourceContent<TAssembly>(string folderName, string fileName) =>
            AssemblyResourceDataProvider.GetResourceContent<TAssembly>(BuildPath(fileName, [folderName]));

    protected static string GetTemplateResourceContent<TAssembly>(IEnumerable<string> folderNames, string fileName) =>
AssemblyResourceDataProvider.GetResourceContent<TAssembly>(BuildPath(fileName, folderNames));

    /// <summary>
    /// Segments are yielded lazily in order; folder 'mail' and file 'a.txt' give Resources,
    /// Templates, mail, a.txt.
    /// </summary>
    private static IEnumerable<string> BuildPath(string fileName, IEnumerable<string>? folders = null)
    {
        yield return "Resources";
        yield return "Templates";

        if (folders != null)
        {
            foreach (var folder in folders)
                yield return folder;
        }

        yield return fileName;
    }

    [GeneratedRegex(@"(\$[0-9a-z-_]+\$)", RegexOptions.IgnoreCase)]
    protected partial Regex ReplacementVariablesRegex();

    /// <summary>
    /// A key of 'DATA' matches a RegistrationKey of 'data'.
    /// </summary>
    public bool AppliesTo(string key)
    {
        var result = key.Equals(RegistrationKey, StringComparison.InvariantCultureIgnoreCase);

        return result;
    }

    public abstract TemplateDataCollection GetTemplateData();
}
