/*
 * Declares an empty record type in the SiMon_Common namespace, with no members.
 */
namespace SiMon_Common;

public record AssemblyReference
{
}
