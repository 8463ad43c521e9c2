#nullable enable

using OneOf;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace SiMon_Common.Packages.Conflicts;

[GenerateOneOf]
public partial class DuplicateImageIdentifierResults :
    OneOfBase<RenameImageIdentifierResolution, OverwriteResolution, SkipResolution>
{
}

public class DuplicateImageIdentifierConflictValidator :
    AbstractConflictValidator<DuplicateImageIdentifier, DuplicateImageIdentifierResults>
{
    public override async Task<ValidationResult> IsValidResolution(DuplicateImageIdentifier conflict,
        DuplicateImageIdentifierResults resolution)
    {
        // Only a rename can clash with an existing identifier, so overwrite and skip always pass.
        return await resolution.Match(
            rename => CheckForValidRename(conflict, rename),
            overwrite => SuccessResult,
            skip => SuccessResult);
    }

    public override async Task<ValidationResult> IsValidResolution(DuplicateImageIdentifier conflict,
        ConflictResolution resolution)
    {
        // Any resolution other than a rename, including overwrite and skip, returns
        // NoResolutionResult here, unlike the typed overload above.
        return resolution switch
        {
            RenameImageIdentifierResolution renameResolution => await IsValidResolution(conflict, renameResolution),
            _ => await NoResolutionResult
        };
    }

    public async Task<ValidationResult> IsValidResolution(DuplicateImageIdentifier conflict,
        RenameImageIdentifierResolution resolution)
    {
        return await CheckForValidRename(conflict, resolution);
    }

    private async Task<ValidationResult> CheckForValidRename(DuplicateImageIdentifier conflict,
        RenameImageIdentifierResolution renameResolution)
    {
        await Task.CompletedTask;
        var updatedIdentifier = renameResolution.UpdatedIdentifier;
        // The comparison ignores case, so renaming to "ABC" fails when "abc" is already in use.
        var identifierExists = conflict.IdentifierInUse.Any(x => x.Equals(updatedIdentifier, StringComparison.InvariantCultureIgnoreCase));
        return identifierExists ? ValidationResult.Failure($"Identifier {updatedIdentifier} exists") : ValidationResult.Success();
    }
}
