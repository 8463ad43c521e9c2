#nullable enable

using SiMon_Classes;
using SiMon_Common.MacroEditor;
using SiMon_Common.Packages.CacheUpdate;
using SiMon_Common.Packages.Conflicts;
using SiMon_Common.Packages.Contracts;
using System;
using System.Threading.Tasks;

namespace SiMon_Common.Packages.Conflicts;

public record ResolutionHandlerResult(bool Success, Conflict Conflict, ConflictResolution Resolution)
{
}

/// <summary>
/// 
/// Handles duplicate image conflicts in packages. Fulfils <see cref="IConflictHandler{TConflict}"/>
/// 
/// </summary>
public class DuplicateImageIdentifierHandler : IConflictHandler<DuplicateImageIdentifier>
{
    private readonly CacheUpdateServiceManager _ServiceManager;
    private readonly CacheUpdateSettings _Settings;

    /// <summary>
    /// 
    /// Constructor
    /// 
    /// </summary>
    /// <param name="serviceManager">Database service manager</param>
    /// <param name="settings">Update settings</param>
    public DuplicateImageIdentifierHandler(CacheUpdateServiceManager serviceManager,
        CacheUpdateSettings settings)
    {
        _ServiceManager = serviceManager;
        _Settings = settings;
    }

    /// <summary>
    /// 
    /// Handle the resolution of a conflict
    /// 
    /// </summary>
    /// <param name="conflict">The conflict that needs to be resolved</param>
    /// <param name="resolution">The resolution to the conflict</param>
    /// <returns>The result of the resolution</returns>
    public async Task<ResolutionHandlerResult> Handle(DuplicateImageIdentifier conflict,
        ConflictResolution resolution)
    {
        // Any resolution type not listed here falls back to a skip, so the result still reports
        // Success = true.
        return resolution switch
        {
            RenameImageIdentifierResolution rename => await HandleRename(conflict, rename),
            OverwriteResolution overwrite => await HandleOverwrite(conflict, overwrite),
            SkipResolution skip => await Skip(conflict, skip),
            _ => await Skip(conflict, new SkipResolution())
        };
    }

    /// <summary>
    /// 
    /// Handle the resolution of a conflict given a <see cref="DuplicateImageIdentifierResults"/> instance
    /// 
    /// </summary>
    /// <param name="conflict">The conflict that needs to be resolved</param>
    /// <param name="resolution">The resolution to the conflict as recevived from a user</param>
    /// <returns>The result of the resolution</returns>
    public async Task<ResolutionHandlerResult> Handle(DuplicateImageIdentifier conflict,
        DuplicateImageIdentifierResults resolution)
    {
        return await resolution.Match(
            rename => HandleRename(conflict, rename),
            overwrite => HandleOverwrite(conflict, overwrite),
            skip => Skip(conflict, skip));
    }

    private async Task<ResolutionHandlerResult> HandleRename(DuplicateImageIdentifier conflict,
        RenameImageIdentifierResolution resolution)
    {
        // The package image object itself is renamed and added, so the conflict's PackageImage now
        // carries the new identifier.
        var packageItem = conflict.PackageImage;
        packageItem.Orgname = resolution.UpdatedIdentifier;
        var cache = _ServiceManager.Cache;
        // Nothing here checks the new identifier, so run the validator before this to avoid adding
        // a second clash.
        cache.CachedImages.Add(packageItem);
        _Settings.Progress.Report(new clsDateString($"Added image with new identifier: { resolution.UpdatedIdentifier }"));
        await Task.CompletedTask;
        return new ResolutionHandlerResult(true, conflict, resolution);
    }

    private async Task<ResolutionHandlerResult> HandleOverwrite(DuplicateImageIdentifier conflict,
        OverwriteResolution resolution)
    {
        var packageItem = conflict.PackageImage;
        var cachedItem = conflict.CachedImage;
        // Only the name and binary are copied; the cached image keeps its own identifier and other
        // fields.
        cachedItem.Bez= packageItem.Bez;
        cachedItem.Binary = packageItem.Binary;
        // Flags the binary as changed so it is written out again.
        cachedItem.BinaryUpdate = true;
        _Settings.Progress.Report(new clsDateString("Overwriting existing image binaries"));
        var cachedTdb = _ServiceManager.Cache.TDB;
        // The local copy of the old image is removed so it is not served in place of the new
        // binary.
        await _ServiceManager.LocalStorage.RemoveLocalImageForNetworkName(cachedTdb, cachedItem);
        await Task.CompletedTask;
        return new ResolutionHandlerResult(true, conflict, resolution);
    }

    private async Task<ResolutionHandlerResult> Skip(DuplicateImageIdentifier conflict,
        SkipResolution resolution)
    {
        // The cache is left untouched; only progress is reported, and the result still counts as
        // successful.
        _Settings.Progress.Report(new clsDateString($"Skipped image {conflict.PackageImage.Orgname}"));
        await Task.CompletedTask;
        return new ResolutionHandlerResult(true, conflict, resolution);
    }
}
