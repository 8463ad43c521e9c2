/*
 * Fixed names used in the cache. The global resource names give WPF, Xamarin and Avalonia each
 * their own separate resource set.
 */
namespace SiMon_Common.Packages;

public static class SimonConstants
{
    public const string XNSystemMacroCode = "macrocode";
    public const string GlobalWpfResourcesName = "_GlobalResources";
    public const string GlobalXamarinResourcesName = "_GlobalResources_Xamarin";
    public const string GlobalAvaloniaResourcesName = "_GlobalResources_Avalonia";
    public const string GlobalAvaloniaStylesName = "_GlobalStyles_Avalonia";
}
