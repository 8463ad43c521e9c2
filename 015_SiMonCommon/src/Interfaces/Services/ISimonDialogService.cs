using OneOf;
using SiMon_Classes;
using SiMon_Common.Messages.Async;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace SiMon_Common.Interfaces.Services
{
    /// <summary>
    /// Dialog requests beyond the basic dialog service. Selection requests return a OneOf, so
    /// callers must handle Cancelled and Invalid as well as a result. The missing-packages request
    /// returns true only when Continue is pressed.
    /// </summary>
    public interface ISimonDialogService : IBasicDialogService
    {
        /// <summary>
        /// Sends a request for Xaml type selection.
        /// </summary>
        /// <returns></returns>
        Task<OneOf<NameAndXamlType, Cancelled, Invalid>> SendXamlTypeSelectionRequest();

        /// <summary>
        /// Sends a request for a trigger selection.
        /// </summary>
        /// <param name="availableTrigger"></param>
        /// <returns>The selected trigger.</returns>
        Task<string> SendTriggerSelectionRequest(List<string> availableTrigger);

        /// <summary>
        /// Orders the app to open the given string inside an editor.
        /// </summary>
        /// <param name="title"></param>
        /// <param name="message"></param>
        /// <param name="openAsDialogWindow"></param>
        /// <returns></returns>
        Task OpenTextInEditorWindow(string title, string message, bool openAsDialogWindow = false, string dialogIdentifier = null);

        /// <summary>
        /// Sends a request if packages are missing.
        /// </summary>
        /// <param name="packages"></param>
        /// <returns>True if 'Continue' is pressed.</returns>
        Task<bool> SendPackagesAreMissing(List<MissingDependency> packages);

        /// <summary>
        /// Sends an image selection request.
        /// </summary>
        /// <param name="cachedImage"></param>
        /// <param name="packageImage"></param>
        /// <returns></returns>
        Task<OneOf<RequestImageSelectionResult, Cancelled, Invalid>> SendImageSelectionRequest(clsBilder cachedImage, clsBilder packageImage);
    }
}
