/*
 * Keeps the cache's image collection in step with images loaded from a package, as the
 * image-specific part of the generic collection updater. Each loaded image is looked up by
 * identifier in a dictionary of cached images. With no match it is appended; a byte-identical
 * match is skipped; a match with the same Orgname but different bytes becomes a
 * DuplicateImageIdentifier conflict. A conflict is settled either by a valid resolution already
 * stored in the settings or by asking the conflict resolver until the validator accepts its
 * answer, and the handler then applies it. The type of the applied resolution decides whether the
 * outcome counts as added, updated or skipped.
 */
using OneOf;
using PelroVan.WPF.MacroEditorV2.Models;
using SiMon_Classes;
using SiMon_Compilation;
using SiMon_Common.Packages.Conflicts;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;
using Microsoft.Extensions.DependencyInjection;

namespace SiMon_Common.Packages.CacheUpdate
{
    public class ImageCacheUpdater : AbstractCacheCollectionUpdater<PMimageEntry, clsBilder>
    {
        public ImageCacheUpdater(CacheUpdateServiceManager serviceManager) : base(serviceManager) { }

        protected override ICollection<clsBilder> GetCacheCollection(clsCacheBase cacheInstance) => cacheInstance.CachedImages;

        /// <summary>
        /// Every loaded image is reported as updatable here; clashes between images are decided
        /// through conflict handling on the add path instead.
        /// </summary>
        protected override UpdatableResult CheckIfItemCanBeUpdated(PMimageEntry entry, clsBilder loadedItem, clsBilder existingItem, IProgress<clsDateString> progress)
            => new Updatable();

        protected override async Task<AddOrUpdateResults<PMimageEntry, clsBilder>> AddToCacheCollection(IEnumerable<LoadingResult<PMimageEntry, clsBilder>> loadingResults, CacheUpdateSettings settings)
        {
            AddOrUpdateResults<PMimageEntry, clsBilder> results = new();
            clsCacheBase cache = GetCache(settings);

            // Built once and shared by every per-item call below, so the identifier map is not
            // rebuilt from the cache for each image.
            Dictionary<string, clsBilder> itemDict = GetIdentifierDictionary(cache);
            var progress = settings.Progress;

            foreach (LoadingResult<PMimageEntry, clsBilder> loadingResult in loadingResults)
            {
                // Each item goes through the single-item overload, and its outcome is filed with
                // its loading result into the added, updated or not-added groups that the summary
                // below counts.
                AddOrUpdateResult result = await AddToCacheCollection(loadingResult, settings, itemDict);

                results.Add(result, loadingResult);
            }

            // Example: 3 added, 1 updated and 2 skipped images report "Added/updated 4 entries,
            // skipped 2".
            var totalAddedUpdated = results.AddedItems.Count + results.UpdatedItems.Count;
            var skippedItems = results.NotAddedOrUpdatedItems.Count;
            progress.Report($"Added/updated {totalAddedUpdated} entries, skipped {skippedItems}");

            return results;
        }

        protected override async Task<AddOrUpdateResult> AddToCacheCollection(LoadingResult<PMimageEntry, clsBilder> image, CacheUpdateSettings settings, Dictionary<string, clsBilder>? itemsByIdentifier = null)
        {
            clsCacheBase cache = GetCache(settings);
            // Callers adding a single image may omit the dictionary; it is then built from the
            // current cache.
            itemsByIdentifier ??= GetIdentifierDictionary(cache);

            clsBilder loadingResult = image.Result;
            bool existingImageFound = TryFindItemByIdentifier(itemsByIdentifier, loadingResult.GetIdentifier(), out clsBilder? cachedImage);

            // An identifier match only counts when the bytes are identical, or when the Orgnames
            // agree ignoring case and the bytes differ; a match that is neither falls through and
            // is appended as a new entry.
            if (existingImageFound)
                existingImageFound = IsSameImage(cachedImage!, loadingResult) || await AreConflicting(cachedImage!, loadingResult, settings);

            // Byte-identical images are passed on as well, and HandleConflictingImages skips them.
            if (existingImageFound)
                return await HandleConflictingImages(cachedImage!, loadingResult, settings);

            settings.Progress.Report($"Adding item with identifier ({loadingResult.Orgname})");
            // The loaded image is appended as it is; nothing on this path changes its identifier.
            cache.CachedImages.Add(loadingResult);

            return new Added();
        }

        /// <summary>
        /// Performs the same lookup, conflict handling and append as the single-item
        /// AddToCacheCollection override, but can be called from elsewhere in the assembly.
        /// </summary>
        internal async Task<AddOrUpdateResult> AddImage(LoadingResult<PMimageEntry, clsBilder> image, CacheUpdateSettings settings, Dictionary<string, clsBilder>? itemsByIdentifier = null)
        {
            clsCacheBase cache = GetCache(settings);
            itemsByIdentifier ??= GetIdentifierDictionary(cache);

            clsBilder loadingResult = image.Result;
            bool existingImageFound = TryFindItemByIdentifier(itemsByIdentifier, loadingResult.GetIdentifier(), out clsBilder? cachedImage);

            if (existingImageFound)
                existingImageFound = IsSameImage(cachedImage!, loadingResult) || await AreConflicting(cachedImage!, loadingResult, settings);

            if (existingImageFound)
                return await HandleConflictingImages(cachedImage!, loadingResult, settings);

            settings.Progress.Report($"Adding item with identifier ({loadingResult.Orgname})");
            cache.CachedImages.Add(loadingResult);

            return new Added();
        }

        /// <summary>
        /// Overwrites content and description in place while keeping the existing Orgname, so the
        /// cached entry keeps its identifier; BinaryUpdate marks that the binary was replaced.
        /// </summary>
        protected override void Update(clsBilder existingItem, clsBilder updateItem)
        {
            existingItem.Binary = updateItem.Binary;
            existingItem.BinaryUpdate = true;
            existingItem.Bez = updateItem.Bez;
        }

        /// <summary>
        /// Builds the list without changing the cache: a package image is listed only if its
        /// identifier already exists in the cache and AreConflicting reports it as conflicting.
        /// </summary>
        public override async Task<ConflictCollection> CheckForConflicts(IEnumerable<LoadingResult<PMimageEntry, clsBilder>> items, CacheUpdateSettings settings)
        {
            var cache = GetCache(settings);
            var cachedImagesByIdentifier = GetIdentifierDictionary(cache);

            List<Conflict> foundConflicts = new();
            foreach ((PMimageEntry _, clsBilder packageImage) in items)
            {
                string imageIdentifier = packageImage.GetIdentifier();

                var cachedImageExists = cachedImagesByIdentifier.TryGetValue(imageIdentifier, out clsBilder? cachedImage);

                if (cachedImageExists == false)
                    continue;

                bool imagesAreConflicting = await AreConflicting(cachedImage!, packageImage, settings);

                if (imagesAreConflicting == false)
                    continue;

                // The conflict carries both images together with every identifier currently in the
                // cache.
                DuplicateImageIdentifier conflict = new(packageImage, cachedImage!, cachedImagesByIdentifier.Keys);
                foundConflicts.Add(conflict);
            }

            return CreateConflictCollection(foundConflicts);
        }

        /// <summary>
        /// Handles the case where a package contains an image with an identifier that already exists in the cache
        /// </summary>
        /// <param name="cachedImage">The image in the cache with the conflicting identifier</param>
        /// <param name="packageImage">The image from the package with the conflicting identifier</param>
        /// <param name="settings">The settings of the current cache update</param>
        private async Task<AddOrUpdateResult> HandleConflictingImages(clsBilder cachedImage, clsBilder packageImage, CacheUpdateSettings settings)
        {
            var progress = settings.Progress;

            clsCacheBase cache = GetCache(settings);
            // Identical bytes end here, before any stored resolution is looked up or the resolver
            // is asked, so an exact copy never reaches the handler.
            if (IsSameImage(cachedImage, packageImage))
            {
                string reason = $"Skipping image {packageImage.GetIdentifier()}, because it already exists";
                progress.Report(reason);
                return reason.AsNotAddedOrUpdated();
            }

            DuplicateImageIdentifierHandler handler = new(_ServiceManager, settings);
            ResolutionHandlerResult? result = null;

            // A resolution already stored in settings.ConflictResolutions for exactly this pair of
            // images is used when the validator accepts it; otherwise the resolver is asked.
            if (await IdentifierConflictHasValidResolution(cachedImage, packageImage, settings))
            {
                // GetIdentifierConflict repeats the lookup just made, so its exception is not
                // reached on this path.
                var (conflict, resolution) = await GetIdentifierConflict(cachedImage, packageImage, settings);
                result = await handler.Handle(conflict, resolution);
            }
            else
            {
                // Unlike CheckForConflicts, the identifier list here comes from the Orgnames of
                // the cache collection rather than from dictionary keys.
                IEnumerable<string> imageIdentifiers = GetCacheCollection(cache).Select(x => x.Orgname);

                DuplicateImageIdentifier conflict = new(packageImage, cachedImage, imageIdentifiers);
                bool foundValidResolution = false;
                ConflictResolverSettings resolverSettings = new() { Progress = settings.Progress };

                // The resolver is asked again after each answer the validator rejects; the handler
                // runs once, for the first accepted answer, which also ends the loop.
                while(foundValidResolution == false)
                {
                    DuplicateImageIdentifierResults resolution = await _ConflictResolver.Resolve(conflict, resolverSettings);
                    foundValidResolution = await IsValidResolution(conflict, resolution);
                    
                    if(foundValidResolution) 
                        result = await handler.Handle(conflict, resolution);
                }
            }

            return GetResultForResolution(result);
        }

        /// <summary>
        /// A null handler result becomes an error result rather than an exception.
        /// </summary>
        private static AddOrUpdateResult GetResultForResolution(ResolutionHandlerResult? result)
        {
            if (result == null)
                return ErrorExtensions.AsError("Received no result");

            // A rename resolution counts as Added, an overwrite as Updated, and any other
            // resolution type as skipped.
            return result.Resolution switch
            {
                RenameImageIdentifierResolution => new Added(),
                OverwriteResolution => new Updated(),
                _ => "Skipped".AsNotAddedOrUpdated()
            };
        }

        /// <summary>
        /// Two images conflict when their Orgnames match ignoring case, for example "Logo.png" and
        /// "LOGO.PNG", and their bytes differ; identical bytes are never a conflict.
        /// </summary>
        private static async Task<bool> AreConflicting(clsBilder cachedImage, clsBilder packageImage, CacheUpdateSettings settings)
        {
            if (cachedImage.Orgname.Equals(packageImage.Orgname, StringComparison.InvariantCultureIgnoreCase) == false)
                return false;

            bool bothImagesAreTheSame = IsSameImage(cachedImage, packageImage);
            if (bothImagesAreTheSame)
                return false;

            if (await IdentifierConflictHasValidResolution(cachedImage, packageImage, settings))
                return true;

            return true;
        }

        private static bool IsSameImage(clsBilder cachedImage, clsBilder packageImage)
        {
            // Compares the two binaries element by element, so both the length and the content
            // must match.
            bool valuesAreEqual = cachedImage.Binary.SequenceEqual(packageImage.Binary);
            return valuesAreEqual;
        }

        /// <summary>
        /// True only when a stored conflict exists for this exact pair and the validator accepts
        /// its resolution; a missing entry gives false rather than an exception.
        /// </summary>
        private static async Task<bool> IdentifierConflictHasValidResolution(clsBilder cachedImage, clsBilder packageImage, CacheUpdateSettings settings)
        {
            ConflictAndResolution<DuplicateImageIdentifier>? foundConflict = await FindIdentifierConflict(cachedImage, packageImage, settings);
            if (foundConflict == null)
                return false;

            bool results = await IsValidResolution(foundConflict.Conflict, foundConflict.Resolution);

            if (results == false)
                return false;

            return true;
        }

        /// <summary>
        /// This overload checks an answer returned by the conflict resolver, and the one below
        /// checks a stored ConflictResolution; each creates a fresh validator.
        /// </summary>
        private static async Task<bool> IsValidResolution(DuplicateImageIdentifier conflict, DuplicateImageIdentifierResults resolution)
        {
            DuplicateImageIdentifierConflictValidator validator = new();
            ValidationResult result = await validator.IsValidResolution(conflict, resolution);

            return result.IsResolved;
        }

        private static async Task<bool> IsValidResolution(DuplicateImageIdentifier conflict, ConflictResolution resolution)
        {
            DuplicateImageIdentifierConflictValidator validator = new();
            ValidationResult result = await validator.IsValidResolution(conflict, resolution);

            return result.IsResolved;
        }

        /// <summary>
        /// Callers must first confirm through IdentifierConflictHasValidResolution that an entry
        /// exists; otherwise this throws InvalidOperationException.
        /// </summary>
        private static async Task<ConflictAndResolution<DuplicateImageIdentifier>> GetIdentifierConflict(clsBilder cachedImage, clsBilder packageImage, CacheUpdateSettings settings)
        {
            ConflictAndResolution<DuplicateImageIdentifier>? foundConflict = await FindIdentifierConflict(cachedImage, packageImage, settings);

            if (foundConflict == null)
                throw new InvalidOperationException("Found no conflict resolution");

            return foundConflict;
        }

        private static async Task<ConflictAndResolution<DuplicateImageIdentifier>?> FindIdentifierConflict(clsBilder cachedImage, clsBilder packageImage, CacheUpdateSettings settings)
        {
            ConflictResolutionCollection conflictResolutions = settings.ConflictResolutions;
            var conflicts = conflictResolutions.FindConflicts<DuplicateImageIdentifier>();

            // The first stored conflict whose cached image and package image both match is taken;
            // later entries for the same pair are ignored.
            ConflictAndResolution<DuplicateImageIdentifier>? foundConflict = conflicts.FirstOrDefault(x
                => x.Conflict.CachedImage == cachedImage
                   && x.Conflict.PackageImage == packageImage);

            return foundConflict;
        }

        /// <summary>
        /// Import data comes from the container's Images, removal data from the package
        /// description's Images, and both report accessors point at the Images sections of the
        /// reports.
        /// </summary>
        protected override IEnumerable<LoadingResult<PMimageEntry, clsBilder>> GetRelevantImportData(PackageImportContainer container)
          => container.Images;

        protected override IEnumerable<PMimageEntry> GetRelevantRemoveData(clsPaketBeschreibung container)
            => container.Images;

        protected override UpdateReport<clsBilder> GetUpdateReport(CacheUpdateReport report)
            => report.Images;

        protected override RemoveReport<PMimageEntry> GetRemoveReport(CacheRemoveReport report)
            => report.Images;
    }
}
