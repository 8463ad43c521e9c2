/*
 * Lists the keys that occur more than once for one resource type, so that callers can report them
 * per type.
 */
using System.Collections.Generic;
using RenreNo.WPF.Enums;

namespace RenreNo.WPF.ReturnValues;

public class ResourceDuplicates
{
    public ResourceType ItemType { get; }
    public List<string> DuplicateKeys { get; }

    public ResourceDuplicates(ResourceType itemType, List<string> duplicateKeys)
    {
        ItemType = itemType;
        DuplicateKeys = duplicateKeys;
    }
}
