/*
 * Contract for localisation: lists available localisations, matches a key to one, reads stored and
 * default choices, and offers static helpers that apply a culture process-wide.
 */
using System.Globalization;

using SiMon_Classes;
using SiMon_Common.Models;

namespace SiMon_Common.Interfaces.Services;

public interface ILocalisationService
{
    Dictionary<LocalisationType, LocalisationHelper> AvailableLocalisations { get; }

    LocalisationHelper? MatchLocalisationString(String key);

    Task<CultureInfo?> GetStoredCultureInfo();
    
    Task<LocalisationHelper?> GetStoredLocalisationHelper();

    Task<LocalisationType> GetStoredLocalisationType();

    Task<string?> GetStoredLocalisationIdentifier();

    CultureInfo GetDefaultCultureInfo();
    LocalisationType GetDefaultLocalisation();

    LocalisationHelper GetDefaultLocalisationHelper();
    
    string GetDefaultLocalisationIdentifier();

    /// <summary>
    /// Builds the CultureInfo via CreateCultureInfo, then applies it as the CultureInfo overload
    /// does.
    /// </summary>
    static void SetThreadCulture(LocalisationHelper helper)
    {
        var ci = helper.CreateCultureInfo();

        // Set the new culture
        CultureInfo.DefaultThreadCurrentCulture = ci;
        CultureInfo.DefaultThreadCurrentUICulture = ci;
        // The defaults reach threads without a culture of their own; the current thread is set
        // directly since it may already have one.
        System.Threading.Thread.CurrentThread.CurrentCulture = ci;
        System.Threading.Thread.CurrentThread.CurrentUICulture = ci;
    }

    static void SetThreadCulture(CultureInfo ci)
    {
        // Set the new culture
        CultureInfo.DefaultThreadCurrentCulture = ci;
        CultureInfo.DefaultThreadCurrentUICulture = ci;
        Thread.CurrentThread.CurrentCulture = ci;
        Thread.CurrentThread.CurrentUICulture = ci;
    }
}
