/*
 * Passes duplicate image-identifier conflicts to a DuplicateImageIdentifierResolver and returns
 * its results unchanged.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Conflicts;
using RenreNo.WPF.Interfaces.Services;

namespace RenreNo.WPF.Services;

public class PackageConflictResolver : IConflictResolver
{
    private readonly Lazy<DuplicateImageIdentifierResolver> _DuplicateImageIdentifierResolver;

    public PackageConflictResolver(clsCacheBase cache, IMessageService messageService)
    {
        // The resolver is built on the first Resolve call and then reused, with the cache and
        // message service given here.
        _DuplicateImageIdentifierResolver = new(() => new DuplicateImageIdentifierResolver(cache, messageService));

    }


    public async Task<DuplicateImageIdentifierResults> Resolve(DuplicateImageIdentifier conflict, ConflictResolverSettings settings)
    {
        var resolver = _DuplicateImageIdentifierResolver.Value;
        return await resolver.Resolve(conflict, settings);

    }
}
