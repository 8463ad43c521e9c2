namespace SiMon_Common.Models;

/// <summary>
/// What the local storage knows of the local copy of a host's image.
/// </summary>
public class LocalImageInformation
{
}
