/*
 * Holds the options read at startup: culture, debug flag, profile, reset and fullscreen switches,
 * and an optional router address override.
 */
using RenreNo.WPF.Miscellaneous;
using System.Globalization;

namespace RenreNo.WPF.Models;

/// <summary>
/// Startup Settings for the DevOps application.
/// </summary>
public class DevOpsStartupSettings
{
    #region Properties

    public CultureInfo Culture { get; set; }

    public bool DebugVersion { get; set; }

    public string StartupProfile { get; set; }

    public bool ResetSettingsOnStartup { get; set; }

    public bool UseFullscreen { get; set; }

    public bool OverwriteRouterSettings { get; set; }

    public string RouterIP { get; set; }

    /// <summary>
    /// Port 80 is used unless another value is assigned.
    /// </summary>
    public int RouterPort { get; set; } = 80;

    #endregion
}
