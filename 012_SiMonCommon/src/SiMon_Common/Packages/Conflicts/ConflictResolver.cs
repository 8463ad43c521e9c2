#nullable enable

using SiMon_Classes;
using SiMon_Common.MacroEditor;
using SiMon_Common.Packages.CacheUpdate;
using SiMon_Common.Packages.Conflicts;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Utility;
using System;
using System.Threading.Tasks;
using static System.Net.Mime.MediaTypeNames;

namespace SiMon_Common.Packages.Conflicts;

public class ConflictResolverSettings
{
    /// <summary>
    /// Returns a new instance on every access, so changing the Progress of one default never
    /// affects another.
    /// </summary>
    public static ConflictResolverSettings Default => new();

    /// <summary>
    /// Progress falls back to TracingProgress unless a caller sets its own.
    /// </summary>
    public IProgress<clsDateString> Progress { get; set; } = new TracingProgress();
}

/// <summary>
///     Resolver that generates default resolutions for given conflicts
/// </summary>
public class DefaultConflictResolver : IConflictResolver
{
    /// <summary>
    ///     
    ///     Generate the default resolution for a given conflict
    ///     
    /// </summary>
    /// <param name="conflict">Conflict to generate a default resolution for</param>
    /// <param name="settings">Conflict resolver settings. Used for progress info</param>
    /// <returns>Default resolution for the given conflict</returns>
    public async Task<DuplicateImageIdentifierResults> Resolve(
        DuplicateImageIdentifier conflict,
        ConflictResolverSettings settings)
    {
        // Keeps the async signature without doing any asynchronous work.
        await Task.CompletedTask;

        // The default is always a rename to a fresh GUID string, which is very unlikely to clash
        // with an identifier already in use.
        return new RenameImageIdentifierResolution(Guid.NewGuid().ToString());
    }
}
