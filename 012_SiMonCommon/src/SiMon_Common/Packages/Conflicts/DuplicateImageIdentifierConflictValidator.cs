/*
 * Validates proposed answers to a duplicate image identifier conflict. A resolution arrives either
 * as the three-way union or as a plain ConflictResolution. In both paths a rename goes to
 * CheckForValidRename, while overwrite and skip pass without checks. A rename fails when its new
 * identifier matches any identifier already in use, ignoring case.
 */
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
        return await resolution.Match(
            rename => CheckForValidRename(conflict, rename),
            overwrite => SuccessResult,
            skip => SuccessResult);
    }

    public override async Task<ValidationResult> IsValidResolution(DuplicateImageIdentifier conflict,
        ConflictResolution resolution)
    {
        // Overwrite and skip always pass, as in the typed overload above; any other
        // resolution that is not a rename returns NoResolutionResult here.
        return resolution switch
        {
            RenameImageIdentifierResolution renameResolution => await IsValidResolution(conflict, renameResolution),
            OverwriteResolution => await SuccessResult,
            SkipResolution => await SuccessResult,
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
        // Runs synchronously; the completed await only gives the method its async Task shape.
        await Task.CompletedTask;
        var updatedIdentifier = renameResolution.UpdatedIdentifier;
        // The comparison is case-insensitive under the invariant culture, so renaming to "Logo"
        // fails when "logo" is already listed; an empty IdentifierInUse list lets every rename
        // pass.
        var identifierExists = conflict.IdentifierInUse.Any(x => x.Equals(updatedIdentifier, StringComparison.InvariantCultureIgnoreCase));
        return identifierExists ? ValidationResult.Failure($"Identifier {updatedIdentifier} exists") : ValidationResult.Success();
    }
}
