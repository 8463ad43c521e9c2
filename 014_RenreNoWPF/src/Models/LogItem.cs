namespace RenreNo.WPF.Models;

/// <summary>
/// One line of an information list, newest first by LogDate.
/// </summary>
public class LogItem(string message, DateTime? logDate = null)
{
    public DateTime LogDate { get; } = logDate ?? DateTime.Now;
    public string Message { get; } = message;
}
