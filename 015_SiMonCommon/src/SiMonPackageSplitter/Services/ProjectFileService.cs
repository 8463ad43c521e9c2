/*
 * Reads and edits project files by matching their raw text with regular expressions, not by
 * parsing XML. A project file is found by a wildcard search in one directory. Its ProjectReference
 * Include paths can be collected, and its single TargetFramework value can be read or rewritten in
 * place. Each method reads the file text from disk again, so results reflect the file as it is at
 * call time. A missing project file or target framework is logged through the injected logger and
 * reported by a false return.
 */
using System.Diagnostics.CodeAnalysis;
using System.Text.RegularExpressions;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Classes;

namespace SiMonPackageSplitter.Services;


public partial class ProjectFileService(IExtendedLogger logger) : IProjectFileService
{

    /// <summary>
    /// {0} receives the new framework moniker, so "net8.0" gives
    /// &lt;TargetFramework&gt;net8.0&lt;/TargetFramework&gt;.
    /// </summary>
    private const string _TargetFrameworkFormat = /*lang=xml*/@"<TargetFramework>{0}</TargetFramework>";

    private readonly IExtendedLogger _Logger = logger;


    public bool TryFindProjectFile(DirectoryInfo projectDirectory, [NotNullWhen(true)] out FileInfo? projectFile)
    {
        // The pattern matches extensions with two characters before "proj", such as .csproj or
        // .vbproj. If several files match, only the first one GetFiles returns is used.
        FileInfo? projectFileCandidate = projectDirectory.GetFiles("*.??proj").FirstOrDefault();
        projectFile = projectFileCandidate;
        if (projectFileCandidate == null)
        {
            _Logger.LogTrace($"Found no project file in: '{projectDirectory.FullName}'");
            return false;
        }
        return projectFile is not null;
    }


    public List<ProjectReferenceInfo> FindProjectReferences(FileInfo projectFile)
    {
        var projectFileContent = File.ReadAllText(projectFile.FullName);
        List<ProjectReferenceInfo> projectReferences = [];
        // The lazy capture stops at the first closing quote, so two references on one line yield
        // two separate paths. Only the exact text <ProjectReference Include=" with one space
        // matches.
        var matches = ProjectReferenceRegex().Matches(projectFileContent);
        foreach (var match in matches.OfType<Match>())
        {
            if (match.Success == false)
                continue;
            // Group 1 is the Include value as written, for example "..\Lib\Lib.csproj", passed on
            // without resolving.
            var firstReferenceGroupValue = match.Groups[1].Value;
            var projectReference = new ProjectReferenceInfo(firstReferenceGroupValue);
            projectReferences.Add(projectReference);
        }
        return projectReferences;
    }


    [GeneratedRegex("<ProjectReference Include=\"(.*?)\"")]
    private partial Regex ProjectReferenceRegex();


    public void UpdateTargetFramework(FileInfo projectFile, string updatedTargetFramework)
    {
        var regex = TargetFrameworkRegex();
        var projectFileContent = File.ReadAllText(projectFile.FullName);
        // Reads the file again only to confirm that a non-blank framework exists. Otherwise the
        // file is left unchanged.
        if (!TryGetTargetFramework(projectFile, out _))
            return;
        var replaceValue = string.Format(_TargetFrameworkFormat, updatedTargetFramework);
        // Replace rewrites every match. Because "." skips newlines, a match never spans lines.
        var updatedProjectFileContent = regex.Replace(projectFileContent, replaceValue);
        File.WriteAllText(projectFile.FullName, updatedProjectFileContent);
    }


    public bool TryGetTargetFramework(FileInfo projectFile, [NotNullWhen(true)] out string? targetFramework)
    {
        targetFramework = null;
        var regex = TargetFrameworkRegex();
        var projectFileContent = File.ReadAllText(projectFile.FullName);
        var targetFrameworkMatch = regex.Match(projectFileContent);
        if (!targetFrameworkMatch.Success)
        {
            _Logger.LogWarning($"Found no target-framework in project file: '{projectFile.FullName}'");
            return false;
        }
        targetFramework = targetFrameworkMatch.Groups[1].Value;
        // "<TargetFramework> </TargetFramework>" matches but returns false. A <TargetFrameworks>
        // element never matches, because ">" must follow the name directly.
        return !string.IsNullOrWhiteSpace(targetFramework);
    }


    [GeneratedRegex("<TargetFramework>(.*)</TargetFramework>")]
    private partial Regex TargetFrameworkRegex();

}
