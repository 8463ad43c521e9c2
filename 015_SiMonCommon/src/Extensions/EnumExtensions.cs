/*
 * Reads enum metadata: GetEnumIndex finds a value's position among the declared values, and
 * GetDescription uses GetAttributeValue to fetch a field's DescriptionAttribute text by
 * reflection, else the default.
 */
using System.ComponentModel;
using System.Reflection;

namespace SiMon_Common.Extensions;

public static class EnumExtensions
{
    public static int GetEnumIndex<TEnum>(this TEnum enumValue)
        where TEnum : struct, Enum
    {
        EqualityComparer<TEnum> comparer = EqualityComparer<TEnum>.Default;

        // Enum.GetValues sorts by unsigned underlying value, not by declaration; with aliases the
        // first equal entry's index wins, and an undeclared value, such as a flag combination,
        // gives -1.
        TEnum[] enumValues = Enum.GetValues<TEnum>();

        for (int i = 0; i < enumValues.Length; i++)
        {
            TEnum iterationValue = enumValues[i];
            if (comparer.Equals(iterationValue, enumValue))
            {
                return i;
            }
        }

        return -1;
    }
    public static string GetDescription(this Enum enumeration, string defaultValue = "") =>
        GetAttributeValue<DescriptionAttribute, string>(enumeration, x => x.Description, defaultValue) ?? defaultValue;

    public static Expected? GetAttributeValue<T, Expected>(
        this Enum enumeration,
        Func<T, Expected> expression,
        Expected? defaultValue = default)
        where T : Attribute
    {

        // Only a declared value's ToString names a field; an undeclared or combined value finds no
        // member and returns the default.
        MemberInfo? member = enumeration
                            .GetType()
                            .GetMember(enumeration.ToString())
                            .FirstOrDefault(member => member.MemberType == MemberTypes.Field);

        if (member is null) return defaultValue;

        // SingleOrDefault throws if the field carries more than one T.
        var attribute = member.GetCustomAttributes(typeof(T), false).Cast<T>().SingleOrDefault();

        if (attribute is null) return defaultValue;

        return expression(attribute);
    }
}
