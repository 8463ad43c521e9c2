// Stand-in for the MahApps.Metro package: only the members SiMon uses (014 Bootstrapper.AddThemes).
using ControlzEx.Theming;

namespace MahApps.Metro.Theming
{
    /// <summary>Library theme provider of MahApps.Metro, passed to LibraryTheme.</summary>
    public class MahAppsLibraryThemeProvider : LibraryThemeProvider
    {
        public static readonly MahAppsLibraryThemeProvider DefaultInstance = new MahAppsLibraryThemeProvider();
    }
}
