/*
 * Checks whether a resolution fits a conflict, with one overload for a specific resolution type
 * and one for the general ConflictResolution.
 */
using SiMon_Common.Packages.Conflicts;

namespace SiMon_Common.Packages.Contracts
{
    public interface IConflictValidator<TConflict, TConflictResolution>
    {
        Task<ValidationResult> IsValidResolution(TConflict conflict, TConflictResolution resolution);
        Task<ValidationResult> IsValidResolution(TConflict conflict, ConflictResolution resolution);
    }
}
