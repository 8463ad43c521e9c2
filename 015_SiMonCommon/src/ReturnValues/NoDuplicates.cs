/*
 * Data-free marker result exposing one shared Default instance.
 */
namespace SiMon_Common.ReturnValues;

public class NoDuplicates
{
    public static readonly NoDuplicates Default = new();
}
