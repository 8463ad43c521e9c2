namespace RenreNo.WPF;

/// <summary>
/// One changed property with its text before and after; hidden values carry one text only.
/// </summary>
public class PropertyValueChangeItem
{
    public PropertyValueChangeItem(string propertyName, string? valueBefore, string? valueAfter)
    {
        PropertyName = propertyName;
        ValueBefore = valueBefore;
        ValueAfter = valueAfter;
    }

    public PropertyValueChangeItem(string propertyName, string text) : this(propertyName, text, text)
    {
        IsHidden = true;
    }

    public string PropertyName { get; }
    public string? ValueBefore { get; }
    public string? ValueAfter { get; }
    public bool IsHidden { get; }
}
