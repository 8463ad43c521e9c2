/*
 * Data-free marker result with one shared Default instance and no state.
 */
namespace SiMon_Common.ReturnValues;

public class NoMissingDependencies
{
    public static readonly NoMissingDependencies Default = new();
}
