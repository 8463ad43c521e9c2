/*
 * Settles the conflict when an imported package image has the same identifier as a cached image,
 * by choosing to skip it, overwrite it or rename it. Resolve passes both images to
 * HandleImageConflict. That method skips silently when the binaries match and otherwise asks the
 * user, through the message service, which image to keep. If the user chooses to add the image
 * separately, a loop asks for a new, unused name and offers a random suggestion. Before every
 * dialog the code waits so that at least 500 ms pass after the last dialog closed.
 * _LastDialogClose tracks that time across all conflicts this instance handles.
 */
using SiMon_Classes;
using SiMon_Common.Messages.Async;
using SiMon_Common.Packages.Conflicts;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.ReturnValues;
using RenreNo.WPF.Interfaces.Services;
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace RenreNo.WPF.Services
{
    public class DuplicateImageIdentifierResolver : IConflictResolver<DuplicateImageIdentifier, DuplicateImageIdentifierResults>
    {
        private readonly clsCacheBase _Cache;
        private readonly IMessageService _MessageService;
        /// <summary>
        /// UTC time the last dialog closed. It starts at DateTime's default value, so the first
        /// dialog opens without delay.
        /// </summary>
        private DateTime _LastDialogClose;

        public DuplicateImageIdentifierResolver(clsCacheBase cache, IMessageService messageService)
        {
            _Cache = cache;
            _MessageService = messageService;
        }

        /// <summary>
        /// Each access creates a new SkipResolution.
        /// </summary>
        private static SkipResolution Skip => new();

        #region Interface Implementation

        public async Task<DuplicateImageIdentifierResults> Resolve(DuplicateImageIdentifier conflict, ConflictResolverSettings settings)
        {
            var cachedImage = conflict.CachedImage;
            var packageImage = conflict.PackageImage;
            var progress = settings.Progress;
            return await HandleImageConflict(cachedImage, packageImage, progress);
        }

        #endregion Interface Implementation

        private async Task<DuplicateImageIdentifierResults> HandleImageConflict(clsBilder cachedImage, clsBilder packageImage, IProgress<clsDateString>? progress)
        {
            var foundImageBinaries = cachedImage.Binary;
            var currentImageBinaries = packageImage.Binary;
            // Compares the two images byte by byte; identical content needs no decision from the
            // user.
            if (foundImageBinaries.SequenceEqual(currentImageBinaries))
            {
                // No need to overwrite, the found and conflicting images are exactly the same, no complains
                progress?.Report($"Skipping image {packageImage.GetIdentifier()}, because it already exists");
                return Skip;
            }

            await WaitToAccountForDialogAnimation();
            var result = await AskUserWhichImageToKeep(cachedImage, packageImage);
            // Recorded right after the dialog returns, so the wait before the next dialog counts
            // from here.
            _LastDialogClose = DateTime.UtcNow;

            // Null means the dialog was cancelled or gave an invalid result;
            // AskUserWhichImageToKeep has already shown a toast in those cases.
            if (result is null || result.Cancelled)
            {
                // Selection was cancelled, no item will be overwritten
                progress?.Report($"Selection was cancelled, skipping image {packageImage.GetIdentifier()}");
                return Skip;
            }

            if (result.AddImageSeparately)
            {
                var newImageIdentifier = await AskForNewImageIdentifier(packageImage);
                if (newImageIdentifier is null)
                {
                    // Input was cancelled, no item will be overwritten
                    progress?.Report($"Entering input was cancelled, skipping image {packageImage.GetIdentifier()}");
                    return Skip;
                }
                else
                {
                    return new RenameImageIdentifierResolution(newImageIdentifier);
                }
            }
            // Overwrites only when the user explicitly picked the package image. Picking the
            // cached image, or making no selection, falls through to Skip and keeps the cached
            // image.
            if (result.ImageWasSelected &&
                result.SelectedImage is not null &&
                result.SelectedImage == packageImage)
            {
                // Overwrites the image
                progress?.Report($"Replacing image binaries for image {packageImage.GetIdentifier()}");
                return new OverwriteResolution();
            }

            return Skip;
        }

        private async Task<string?> AskForNewImageIdentifier(clsBilder packageImage)
        {
            bool userHasEnteredValidIdentifier = false;
            var imageName = packageImage.Orgname;
            // The original extension is captured once and then forced onto whatever name the user
            // types.
            var imageExtension = string.IsNullOrWhiteSpace(imageName) ? "" : Path.GetExtension(imageName);
            // Repeats until the user enters a usable, unused name or cancels. An invalid dialog
            // result or a blank entry just shows the dialog again.
            while (!userHasEnteredValidIdentifier)
            {
                await WaitToAccountForDialogAnimation();
                // A new random suggestion is built on every pass, so each prompt shows a different
                // default.
                var imageNameSuggestion = BuildFileNameSuggestion(packageImage);
                var dialogResult = await _MessageService.SendUserInputRequest("Please enter a new identifier for the image:", "Enter new identifier", imageNameSuggestion);
                _LastDialogClose = DateTime.UtcNow;
                string enteredIdentifier = "";
                bool wasCancelled = false;
                bool invalid = false;
                dialogResult.Switch(
                    x => enteredIdentifier = x,
                    _ => wasCancelled = true,
                    _ => invalid = true
                );

                if (wasCancelled)
                    return null;

                if (invalid)
                    continue;

                if (!string.IsNullOrWhiteSpace(enteredIdentifier))
                {
                    // For example, if the original name is photo.png, an entry of banner.jpg
                    // becomes banner.png. The uniqueness check below uses this final form.
                    var sanitizedImageNameWithExtension = Path.ChangeExtension(enteredIdentifier, imageExtension);
                    // Exact, case-sensitive comparison against the Orgname of every cached image.
                    var foundImage = _Cache.CachedImages.FirstOrDefault(x => string.Equals(x.Orgname, sanitizedImageNameWithExtension));
                    if (foundImage is not null)
                    {
                        // Identifier alread exists
                        SendToast("Identifier already exists");
                        continue;
                    }
                    else
                    {
                        return sanitizedImageNameWithExtension;
                    }
                }
            }
            return null;
        }

        private static string BuildFileNameSuggestion(clsBilder image)
        {
            var name = image.Orgname;
            var iextension = string.IsNullOrWhiteSpace(name) ? "" : Path.GetExtension(name);
            var iname = string.IsNullOrWhiteSpace(name) ? "" : Path.GetFileNameWithoutExtension(name);
            // Path.GetRandomFileName returns a random 8.3 name; dropping its extension leaves
            // eight random characters. So photo.png becomes something like photo (k3j2x9qa).png.
            var imagenumber = Path.GetFileNameWithoutExtension(Path.GetRandomFileName());
            var imageNameSuggestion = $"{iname} ({imagenumber}){iextension}";
            return imageNameSuggestion;
        }

        private async Task WaitToAccountForDialogAnimation()
        {
            // Example: if the last dialog closed 200 ms ago, the remaining wait is 300 ms. After
            // 500 ms or more the value is zero or negative and there is no delay.
            TimeSpan timespanSinceLastDialogWasOpen = DateTime.UtcNow - _LastDialogClose;
            TimeSpan remainingTimeSpanToWait = TimeSpan.FromMilliseconds(500) - timespanSinceLastDialogWasOpen;
            if (remainingTimeSpanToWait.TotalMilliseconds > 0)
                await Task.Delay(remainingTimeSpanToWait);
        }

        private async Task<RequestImageSelectionResult?> AskUserWhichImageToKeep(clsBilder cachedImage, clsBilder packageImage)
        {
            RequestImageSelectionResult? result = null;
            // The three Switch branches handle a result, a cancellation and an invalid answer.
            // Only the first sets result; the other two leave it null and tell the user with a
            // toast.
            var requestResult = await _MessageService.SendImageSelectionRequest(cachedImage, packageImage);
            requestResult.Switch(
                x => result = x,
                _ => SendToast("Dialog was cancelled"),
                _ => SendToast("Result was invalid")
            );
            return result;
        }

        private void SendToast(string message) => _MessageService.SendToastMessage(message);
    }
}
