/*
 * Loads a package description by deserialising info.json from the given directory with
 * Newtonsoft.Json. A missing or blank file, or JSON that deserialises to null, makes it return
 * false. Malformed JSON makes the deserialiser throw an exception instead.
 */
using SiMon_Classes;
using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.Packages.Utility;

public static class PackageInfoFileReader
{
    public static bool TryReadPackageInfo(string directoryPath, [NotNullWhen(true)] out clsPaketBeschreibung? info)
    {
        info = null;

        string fullInfoFilePath = Path.Combine(directoryPath, "info.json");

        if (string.IsNullOrWhiteSpace(fullInfoFilePath))
            return false;

        if (!File.Exists(fullInfoFilePath))
            return false;

        var jsonContent = File.ReadAllText(fullInfoFilePath);

        if (string.IsNullOrWhiteSpace(jsonContent))
            return false;

        info = Newtonsoft.Json.JsonConvert.DeserializeObject<clsPaketBeschreibung>(jsonContent);

        return info is not null;
    }
}
