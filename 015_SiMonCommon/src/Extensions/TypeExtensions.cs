/*
 * Reflection helpers: finds a public property's type by name, or null if none, and cuts the
 * generic arity suffix from a type's name.
 */
namespace SiMon_Common.Extensions;

public static class TypeExtensions
{
    public static Type? TypeOfProperty(this Type type, string propertyName)
    {
        var propInfo = (type.GetProperty(propertyName));

        if (propInfo is null) return null;

        return propInfo.PropertyType;
    }

    public static string GetNameWithoutGenericArity(this Type t)
    {
        string name = t.Name;
        // "List`1" becomes "List"; names without a backtick are returned whole.
        int index   = name.IndexOf('`');
        return index == -1 ? name : name.Substring(0, index);
    }

    public static string GetFullNameWithoutGenericArity(this Type t)
    {
        // FullName is null for generic type parameters, and IndexOf then throws.
        string name = t.FullName!;
        int index   = name.IndexOf('`');
        return index == -1 ? name : name.Substring(0, index);
    }
}
