/*
 * Reads a typed value from nested configuration: every key but the last selects a child section
 * and the last key is read from the innermost one; no keys, or a missing value, yield
 * defaultValue.
 */
using Microsoft.Extensions.Configuration;

namespace SiMon_Common.Extensions;

public static class IConfigurationExtensions
{
    public static T? GetNestedValue<T>(this IConfiguration configuration, T? defaultValue, params string[] keys)
    {
        var size = keys.Length;

        if (size == 0) return defaultValue;

        var section = configuration;

        for (var i = 0; i < size; i++)
        {
            var key = keys[i];
        
            if (section == null)
            {
                break;
            }
        
            // Keys "A", "B", "C" read value C within section A:B.
            if (size - 1 == i)
            {
                return section.GetValue(key, defaultValue);
            }

            section = section.GetSection(key);
        }

        return defaultValue;
    }
}
