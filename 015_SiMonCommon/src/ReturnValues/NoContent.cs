/*
 * Result record for absent content, with an optional message that defaults to empty.
 */
namespace SiMon_Common.ReturnValues;

public record NoContent(string Message = "")
{
}
