/*
 * Immutable pairing of a name with a XamlType, set once through the constructor.
 */
using SiMon_Classes;

namespace SiMon_Common.ReturnValues;

public class NameAndXamlType
{
    public string Name { get; }
    public XamlType XamlType { get; }

    public NameAndXamlType(string name,
                           XamlType xamlType)
    {
        Name = name;
        XamlType = xamlType;
    }
}
