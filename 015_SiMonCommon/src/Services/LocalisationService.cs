/*
 * Keeps a table of two localisations, English and German, built once in the constructor. It
 * resolves the user's choice by reading the "Localisation" string setting from local storage and
 * matching that text against the descriptions of the table's keys. Every default accessor yields
 * English, and the stored lookup falls back to the English description when storage has no value.
 * GetStoredCultureInfo, GetStoredLocalisationType and GetStoredLocalisationIdentifier all go
 * through GetStoredLocalisationHelper.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Classes;

namespace SiMon_Common.Services;

public sealed class LocalisationService : ILocalisationService
{
    private readonly ILocalStorageService _LocalStorageService;

    public LocalisationService(ILocalStorageService localStorageService)
    {
        // The null check runs before the table is built, so a missing storage service fails at
        // construction rather than on the first stored lookup.
        _LocalStorageService = localStorageService ?? throw new ArgumentNullException(nameof(localStorageService));

        AvailableLocalisations = CreateLocalisations();
    }

    public Dictionary<LocalisationType, LocalisationHelper> AvailableLocalisations { get; }

    private static Dictionary<LocalisationType, LocalisationHelper> CreateLocalisations()
    {
        // The fourth argument is true only for English, the same entry that GetDefaultLocalisation
        // and GetDefaultLocalisationHelper return.
        var result = new Dictionary<LocalisationType, LocalisationHelper>
        {
            { LocalisationType.English, new LocalisationHelper("English", "en-US", LocalisationType.English, true) },
            {
                LocalisationType.German,
                new LocalisationHelper("Deutsch/German", "de-DE", LocalisationType.German, false)
            }
        };

        return result;
    }

    public LocalisationHelper MatchLocalisationString(string key)
    {
        var dict = AvailableLocalisations;
        // string.Equals here is ordinal and case-sensitive, so a value that differs from a
        // description only in letter case does not match. When no key matches, FirstOrDefault
        // yields a default pair, and its Value, the default of LocalisationHelper, is returned.
        var result = dict.FirstOrDefault(x => string.Equals(x.Key.GetEnumDescription(), key)).Value;

        return result;
    }

    public async Task<CultureInfo> GetStoredCultureInfo()
    {
        var helper = await GetStoredLocalisationHelper();
        var result = helper.CreateCultureInfo();

        return result;
    }

    public async Task<LocalisationHelper> GetStoredLocalisationHelper()
    {
        var storageService = _LocalStorageService;

        var settingKey = "Localisation";
        // The default is the same GetEnumDescription text that MatchLocalisationString compares
        // against, so a store holding no value still resolves to the English entry.
        var defaultValue = GetDefaultLocalisation().GetEnumDescription();
        var resultValue = await storageService.GetStoredStringSetting(settingKey, defaultValue);
        var result = MatchLocalisationString(resultValue);
        
        return result;
    }

    public async Task<LocalisationType> GetStoredLocalisationType()
    {
        var helper = await GetStoredLocalisationHelper();
        var result = helper.LocalisationType;

        return result;
    }

    public async Task<string> GetStoredLocalisationIdentifier()
    {
        var helper = await GetStoredLocalisationHelper();
        var result = helper.LocalisationIdentifier;

        return result;
    }

    public CultureInfo GetDefaultCultureInfo()
    {
        var type = GetDefaultLocalisationHelper();
        var cultureInfo = type.CreateCultureInfo();

        return cultureInfo;
    }

    public LocalisationType GetDefaultLocalisation()
    {
        return LocalisationType.English;
    }

    public LocalisationHelper GetDefaultLocalisationHelper()
    {
        return AvailableLocalisations[LocalisationType.English];
    }

    public string GetDefaultLocalisationIdentifier()
    {
        return LocalisationType.English.GetEnumDescription();
    }
}
