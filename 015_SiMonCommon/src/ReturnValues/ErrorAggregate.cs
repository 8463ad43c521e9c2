/*
 * Collects error records in a list, accepting them one at a time, as a plain sequence, or
 * unwrapped from OneOf Error wrappers by taking each wrapper's Value.
 */
using System.Collections.Generic;
using System.Linq;
using OneOf.Types;

namespace SiMon_Common.ReturnValues;

public class ErrorAggregate : List<ErrorData>
{
    public ErrorAggregate()
    {
    }

    public ErrorAggregate(ErrorData error)
    {
        Add(error);
    }

    public ErrorAggregate(IEnumerable<ErrorData> errors)
    {
        AddRange(errors);
    }

    public ErrorAggregate(IEnumerable<Error<ErrorData>> errors)
    {
        AddRange(errors);
    }

    public void AddRange(IEnumerable<Error<ErrorData>> errors)
    {
        AddRange(errors.Select(x => x.Value));
    }
}
