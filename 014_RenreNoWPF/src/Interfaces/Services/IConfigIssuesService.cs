using RenreNo.WPF.ReturnValues;

namespace RenreNo.WPF.Interfaces.Services;

/// <summary>
/// Finds duplicate identifiers and resource keys in the configuration.
/// </summary>
public interface IConfigIssuesService
{
    bool ConfigHasIssues { get; }
    bool HasIdentifierIssues { get; }
    bool HasResourceIssues { get; }
    List<IdentifierDuplicates> IdentifierDuplicates { get; }
    List<ResourceDuplicates> ResourceDuplicates { get; }
    Task AnalyseConfigIssues(bool sendMessage = true);
}
