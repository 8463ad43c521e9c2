/*
 * Joins every error of an aggregate into one comma-separated line numbered from zero, for example
 * "Error 0: A, Error 1: B"; an empty aggregate yields an empty string.
 */
using System.Linq;
using System.Text;
using OneOf.Types;

namespace SiMon_Common.ReturnValues;

public static class ErrorAggregateExtensions
{
    public static string ToDialogString(this ErrorAggregate data, bool fullException = true)
    {
        StringBuilder str = new();

        foreach (( ErrorData error, int index ) in data.Select(( x, i ) => ( x, i ))) {
            if ( index != 0 ) {
                str.Append(", ");
            }

            str.Append("Error ").Append(index).Append(": ");
            ErrorDataExtensions.AddDialogString(str, error, fullException);
        }

        string result = str.ToString();
        return result;
    }
}
