/*
 * Failure result with a reason; Default uses the private constructor's placeholder reason.
 */
namespace SiMon_Common.ReturnValues;

public class Invalid
{
    public string Reason { get; }

    public Invalid(string reason)
    {
        Reason = reason;
    }

    private Invalid()
    {
        Reason = "No reason specified";
    }

    public static readonly Invalid Default = new();
}
