/*
 * An immutable record that pairs a display label with a count of changes.
 */
namespace RenreNo.WPF.Models;

public record ChangeStatistic
{
    public string ChangeDisplayValue { get; }
    public int NumberOfChanges { get; }

    public ChangeStatistic(string changeDisplayValue, int numberOfChanges)
    {
        ChangeDisplayValue = changeDisplayValue;
        NumberOfChanges = numberOfChanges;
    }
}
