/*
 * Empty value type signalling that an add operation took place.
 */
namespace SiMon_Common.ReturnValues;
public record struct Added
{
}
