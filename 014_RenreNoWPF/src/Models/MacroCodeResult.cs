/*
 * Pairs generated assembly code text with the source of its compiler flags.
 */
using RenreNo.WPF.Enums;

namespace RenreNo.WPF.Models
{
    public record MacroCodeResult(string AssemblyCode, CompilerFlagsSource CompilerFlagsSource)
    {
    }
}
