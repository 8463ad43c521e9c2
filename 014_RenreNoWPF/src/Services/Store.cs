/*
 * Holds a single mutable value of any type behind GetValue and SetValue, with no change
 * notification or locking. The subclasses only fix the type argument for strings, bools,
 * clsSchemaXAML, clsMacroVorlage and an int-to-string dictionary; reference values are stored, not
 * copied.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Services;

public class Storage<TPropertyType>
{
    private TPropertyType _Value;

    public Storage(TPropertyType value)
    {
        _Value = value;
    }

    public TPropertyType GetValue()
        => _Value;

    public void SetValue(TPropertyType value)
    {
        _Value = value;
    }
}

public class StringStorage : Storage<string>
{
    public StringStorage(string value) : base(value)
    {
    }
}

public class BoolStorage : Storage<bool>
{
    public BoolStorage(bool value) : base(value)
    {
    }
}

public class ClsSchemaXAMLStorage : Storage<clsSchemaXAML>
{
    public ClsSchemaXAMLStorage(clsSchemaXAML value) : base(value)
    {
    }
}
public class ClsMacroVorlageStorage : Storage<clsMacroVorlage>
{
    public ClsMacroVorlageStorage(clsMacroVorlage value) : base(value)
    {
    }
}

public class DicOfIntStringStorage : Storage<Dictionary<int, string>>
{
    public DicOfIntStringStorage(Dictionary<int, string> value) : base(value)
    {
    }
}
