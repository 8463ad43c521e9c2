/*
 * Result record carrying only a reason string, compared by value.
 */
namespace SiMon_Common.ReturnValues;

public record NotAddedOrUpdated(string Reason)
{
}
