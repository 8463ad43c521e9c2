namespace SiMon_Common.Packages.Models;





/// <summary>
/// Provides settings for configuring the behavior of the SiMon loader.
/// </summary>
/// <remarks>The properties in this class control optional runtime behaviors such as checks when
/// loading SiMon packages. All properties default to safe values for typical usage scenarios. The default instance can
/// be obtained using the Default property.</remarks>
public class PackageLoaderSettings
{

    /// <summary>
    /// Gets or sets a value indicating whether to skip all checks.
    /// </summary>
    public bool SkipChecks { get; set; }

    /// <summary>
    /// Gets a new instance with the default settings.
    /// </summary>
    public static PackageLoaderSettings Default => new();
}
