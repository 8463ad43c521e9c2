/*
 * Pairs a configuration entry with the object loaded from it, and lets callers split the pair back
 * into both parts through tuple-style deconstruction.
 */
namespace SiMon_Common.Packages.Models;

public class LoadingResult<TEntry, TResult>(TEntry entry, TResult result)
{
    public TEntry ConfigEntry { get; } = entry;
    public TResult Result { get; } = result;

    public void Deconstruct(out TEntry entry, out TResult result)
    {
        entry = ConfigEntry;
        result = Result;
    }
}
