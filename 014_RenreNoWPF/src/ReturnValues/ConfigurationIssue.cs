/*
 * Carries a message about a configuration problem; a null message keeps the "No message" default,
 * which Default also holds.
 */
namespace RenreNo.WPF.ReturnValues;

public class ConfigurationIssue
{
    internal string Message { get; } = "No message";

    internal ConfigurationIssue()
    {

    }

    internal ConfigurationIssue(string message)
    {
        Message = message ?? Message;
    }

    internal static ConfigurationIssue Default = new();
}
