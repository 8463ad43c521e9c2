/*
 * Defines the abstract base for change-list rows, which only requires a display name. It has two
 * concrete rows: a header carrying just text, and a row pairing a clsDataKonfig with a value to
 * push.
 */
using SiMon_Classes;

namespace RenreNo.WPF.Models;

public abstract class ChangeListBase
{
    public abstract string DisplayName { get; }
}

public class ChangeListDKPushItem : ChangeListBase
{
    public override string DisplayName { get; }

    public ChangeListDKPushItem(clsDataKonfig dataKonfig, object pushValue)
    {
        DataKonfig = dataKonfig;
        PushValue = pushValue;
        // The name is copied once, so replacing DataKonfig through its setter later does not
        // change DisplayName.
        DisplayName = dataKonfig.sName;
    }

    public clsDataKonfig DataKonfig { get; set; }
    public object PushValue { get; set; }
}

public class ChangeListHeader : ChangeListBase
{
    public override string DisplayName { get; }

    public ChangeListHeader(string displayName)
    {
        DisplayName = displayName;
    }
}
