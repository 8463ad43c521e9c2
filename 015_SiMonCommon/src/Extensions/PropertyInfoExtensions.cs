/*
 * Reads a value from an attribute declared directly on a property, returning defaultValue when the
 * attribute is absent or the read value is null.
 */
using System.Reflection;

namespace SiMon_Common.Extensions;

public static class PropertyInfoExtensions
{
    public static TValue? GetAttributeValue<TAttribute, TValue>(
        this PropertyInfo propertyInfo,
        Func<TAttribute, TValue?> propertyExpression,
        TValue? defaultValue)
        where TAttribute : Attribute 
    {
        var attribute = propertyInfo.GetCustomAttribute<TAttribute>(false);

        if (attribute is null) return defaultValue;

        var value = propertyExpression(attribute);

        return value == null ? defaultValue : value;
    }
}
