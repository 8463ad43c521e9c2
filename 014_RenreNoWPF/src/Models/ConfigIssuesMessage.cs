namespace RenreNo.WPF.Models;

/// <summary>
/// The result of the configuration issue analysis.
/// </summary>
public class ConfigIssuesMessage(bool hasIssues, int totalAmountOfIssues)
{
    public bool HasIssues { get; } = hasIssues;
    public int TotalAmountOfIssues { get; } = totalAmountOfIssues;
}
