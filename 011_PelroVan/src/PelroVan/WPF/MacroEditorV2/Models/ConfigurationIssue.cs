/*
 * Immutable pairing of an issue category with a readable description, both fixed in the
 * constructor.
 */
using PelroVan.WPF.MacroEditorV2.Enums;

namespace PelroVan.WPF.MacroEditorV2.Models;

public class ConfigurationIssue
{
    public ConfigurationIssue(ConfigurationIssueType issueType, string issueDescription)
    {
        IssueType = issueType;
        IssueDescription = issueDescription;
    }

    public ConfigurationIssueType IssueType { get; }

    public string IssueDescription { get; }
}
