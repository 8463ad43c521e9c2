/*
 * Pairs a save type with the keys found more than once for it; the list passed in is stored as
 * given, not copied.
 */
using SiMon_Classes;

namespace RenreNo.WPF.ReturnValues;

public class IdentifierDuplicates
{
    public DevOpsSaveType ItemType { get; }
    public List<string> DuplicateKeys { get; }

    public IdentifierDuplicates(DevOpsSaveType itemType, List<string> duplicateKeys)
    {
        ItemType = itemType;
        DuplicateKeys = duplicateKeys;
    }
}
