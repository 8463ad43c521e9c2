/*
 * Result record carrying the location string of something extracted.
 */
namespace SiMon_Common.ReturnValues;

public record Extracted(string Location)
{
}
