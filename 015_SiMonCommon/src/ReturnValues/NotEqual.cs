/*
 * Record holding a reason string; records compare by value, not by reference.
 */
namespace SiMon_Common.ReturnValues;

public record NotEqual(string Reason)
{
}
