namespace SiMon_Common.Utility;

/// <summary>
/// Hands out a new random value of T on each call.
/// </summary>
public class RandomGenerator<T>(Func<T> generate)
{
    public T Next() => generate();
}
