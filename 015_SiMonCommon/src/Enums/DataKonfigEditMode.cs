namespace SiMon_Common.Enums;

/// <summary>
/// What the data point edit window does: edit the given data point, or add a new one from a template.
/// </summary>
public enum DataKonfigEditMode
{
    EditExisting,
    AddNewByTemplate
}
