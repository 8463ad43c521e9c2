/*
 * Contract for the activity log, which receives AddMessageToEditorActivityMessage through the
 * messenger and exposes its entries as a collection view.
 */
using System;
using System.ComponentModel;

using CommunityToolkit.Mvvm.Messaging;

using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Messages;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    public interface IEditorActivityLogService : IRecipient<AddMessageToEditorActivityMessage>
    {
        int ActivityLimit { get; set; }

        /// <summary>
        /// The observable collection of activities.
        /// </summary>
        ICollectionView Activities { get; }

        /// <summary>
        /// Priority defaults to MessagePriority.Default, and the timestamp is null when it is left
        /// out.
        /// </summary>
        void AddActivity(string message, MessagePriority priority = MessagePriority.Default, DateTime? timestamp = null);

        void ClearActivities();
    }
}
