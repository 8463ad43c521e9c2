/*
 * Reads and writes LoadMultiplePackagesSettings as JSON files and reports every failure as false
 * rather than throwing. Loading uses default serializer options, so property names must match
 * exactly. Writing uses indented output and refuses to overwrite an existing file.
 */
using System.Diagnostics.CodeAnalysis;
using System.Text.Json;

namespace SiMon_Common.Packages.MultiplePackages;
public static class MultiplePackagesSettingsFileHandler
{
    private static readonly JsonSerializerOptions _JsonSerializerOptions = new()
    {
        WriteIndented = true,
    };

    public static bool TryLoad(string file, [NotNullWhen(true)] out LoadMultiplePackagesSettings? settings)
    {
        settings = null;
        if (!File.Exists(file)) return false;
        try
        {
            string json = File.ReadAllText(file);
            settings = JsonSerializer.Deserialize<LoadMultiplePackagesSettings>(json);
            // A JSON literal null deserializes to null and is reported as failure.
            return settings != null;
        }
        catch (Exception)
        {
            return false;
        }
    }

    public static bool Store(string file, LoadMultiplePackagesSettings settings)
    {
        // An existing file is never replaced; the call returns false before any serialization.
        if (File.Exists(file)) return false;
        try
        {
            string json = JsonSerializer.Serialize(settings, _JsonSerializerOptions);
            File.WriteAllText(file, json);
            return true;
        }
        catch (Exception)
        {
            return false;
        }
    }
}
