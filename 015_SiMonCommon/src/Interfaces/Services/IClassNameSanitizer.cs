namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Turns a name into a valid class name.
/// </summary>
public interface IClassNameSanitizer
{
    bool IsSanitizationNecessary(string name);

    string Sanitize(string name);
}
