/*
 * Message carrying its own copies of the selection and preselected item lists, so later caller
 * edits don't alter it.
 */
using SiMon_Common.Interfaces;
using System.Collections.Generic;

namespace SiMon_Common.Messages
{
    public class AddItemsToSelectionMessage(List<string> selection, List<string>? preselectedItems = null) : IMessage
    {

        /// <summary>
        /// A null argument becomes an empty list rather than a null property.
        /// </summary>
        public List<string> Selection {  get; } = [.. selection ?? []];
        public List<string> PreselectedItems { get; } = [.. preselectedItems ?? []];
    }
}
