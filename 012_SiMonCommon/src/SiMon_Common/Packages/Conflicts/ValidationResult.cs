#nullable enable


namespace SiMon_Common.Packages.Conflicts;

/// <summary>
/// Represents the result of a validation
/// </summary>
public class ValidationResult
{
    /// <summary>
    /// Constructor
    /// </summary>
    /// <param name="isResolved">Whether the resolution solves the conflict</param>
    /// <param name="reason">Reason for the validation result</param>
    public ValidationResult(
        bool isResolved,
        string reason)
    {
        // Reason is always set, even on success, so callers can show it without a null check.
        IsResolved = isResolved;
        Reason = reason;
    }

    /// <summary>
    /// Whether the resolution solves the conflict
    /// </summary>
    public bool IsResolved { get; }

    /// <summary>
    /// Reason for the validation result
    /// </summary>
    public string Reason { get; }

    /// <summary>
    /// Indicates the resolution passed validation
    /// </summary>
    /// <returns>Validates the conflict was resolved</returns>
    public static ValidationResult Success()
    {
        // A success always carries the same fixed reason text.
        return new ValidationResult(true, "Successful validation");
    }

    /// <summary>
    /// Indicates that the resolution failed validation
    /// </summary>
    /// <param name="reason">Reason for the failure</param>
    /// <returns>A failure result with a reason</returns>
    public static ValidationResult Failure(string reason)
    {
        return new ValidationResult(false, reason);
    }
}
