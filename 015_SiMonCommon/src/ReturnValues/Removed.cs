/*
 * Empty record struct, so every Removed value equals every other.
 */
namespace SiMon_Common.ReturnValues;

public record struct Removed
{
}
