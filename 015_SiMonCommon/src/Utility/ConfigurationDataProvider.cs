/*
 * Loads configuration items of a type from a file named after it, '<TypeName>.xml' inside
 * contentPath, and deserializes the text through modSerialization. TryGetConfigurationData returns
 * false when the file is missing, blank or yields no items; its out list is never null.
 */
using System.IO;
using SiMon_Classes;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;


namespace SiMon_Common.Utility;
public static class ConfigurationDataProvider
{
    public static bool TryGetConfigurationData<T>(string contentPath, [NotNull] out List<T> items)
         where T : IDevOpsChangeable
    {
        items = [];
        if (!TryFindConfigurationData<T>(contentPath, out var content))
            return false;

        return TryDeserializeData(content, out items);
    }

    private static bool TryFindConfigurationData<T>(string contentPath, [NotNullWhen(true)] out string? content)
        where T : IDevOpsChangeable
    {
        content = null;
        var type = typeof(T);
        var typeName = type.Name;
        var fileName = typeName + ".xml";

        var filePath = Path.Combine(contentPath, fileName);
        if (string.IsNullOrWhiteSpace(filePath) || !File.Exists(filePath))
            return false;

        content = File.ReadAllText(filePath);

        return !string.IsNullOrWhiteSpace(content);
    }

    private static bool TryDeserializeData<T>(string content, [NotNull] out List<T> items)
    {
        items = [];
        var readItems = modSerialization.Deserialize<List<T>>(content);

        if (readItems != null)
        {
            items.AddRange(readItems);
        }

        // An empty deserialized list counts as failure even though the file was read.
        return items.Count > 0;
    }




}
