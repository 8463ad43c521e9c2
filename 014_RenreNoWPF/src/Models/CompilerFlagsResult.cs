/*
 * Pairs a list of compiler flags with where they came from.
 */
using System.Collections.Generic;

using RenreNo.WPF.Enums;

namespace RenreNo.WPF.Models
{
    public record CompilerFlagsResult(List<string> CompilerFlags, CompilerFlagsSource CompilerFlagsSource);
}
