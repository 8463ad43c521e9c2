/*
 * Wraps any value in a OneOf Success<T> result.
 */
using OneOf.Types;

namespace SiMon_Common.Extensions;

public static class SuccessDataExtensions
{
    public static Success<T> AsSuccess<T>(this T successResult)
    {
        return new Success<T>(successResult);
    }
}
