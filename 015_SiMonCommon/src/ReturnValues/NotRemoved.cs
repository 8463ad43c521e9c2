/*
 * Value-compared result record whose only member is a reason string.
 */
namespace SiMon_Common.ReturnValues;

public record NotRemoved(string Reason)
{
}
