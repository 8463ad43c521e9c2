/*
 * Resolver contracts. One fixed form handles duplicate image identifiers. The generic form returns
 * a class result for any Conflict subtype.
 */
using SiMon_Common.Packages.Conflicts;

namespace SiMon_Common.Packages.Contracts
{
    public interface IConflictResolver
    {
        Task<DuplicateImageIdentifierResults> Resolve(DuplicateImageIdentifier conflict, 
            ConflictResolverSettings settings);
    }

    /// <summary>
    /// Because TConflict is contravariant, a resolver written for a base conflict type can be used
    /// where a resolver for a derived type is expected.
    /// </summary>
    public interface IConflictResolver<in TConflict, TResult> 
        where TConflict : Conflict
        where TResult: class
    {
        Task<TResult> Resolve(TConflict conflict, 
            ConflictResolverSettings settings);
    }
}
