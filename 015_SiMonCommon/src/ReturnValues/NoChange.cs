/*
 * Marker result that holds no data and has one shared Default instance.
 */
namespace SiMon_Common.ReturnValues;

public class NoChange
{
    public static readonly NoChange Default = new();
}
