/*
 * Base for conflict validators. Subclasses implement both IsValidResolution overloads, one taking
 * the specific resolution type and one taking the general ConflictResolution, and can return the
 * ready-made success or "No resolution" failure tasks.
 */
using SiMon_Common.Packages.Contracts;

namespace SiMon_Common.Packages.Conflicts;

public abstract class AbstractConflictValidator<TConflict, TConflictResolution> : IConflictValidator<TConflict, TConflictResolution>
{
    public abstract Task<ValidationResult> IsValidResolution(TConflict conflict, TConflictResolution resolution);

    public abstract Task<ValidationResult> IsValidResolution(TConflict conflict, ConflictResolution resolution);

    protected static Task<ValidationResult> SuccessResult => Task.FromResult(ValidationResult.Success());
    protected static Task<ValidationResult> NoResolutionResult => Task.FromResult(ValidationResult.Failure("No resolution"));
}
