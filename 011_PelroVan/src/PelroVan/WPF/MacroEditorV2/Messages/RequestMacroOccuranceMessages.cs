/*
 * Request message carrying a macro template, answered by a result holding an int per editor page
 * and their total.
 */
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Models;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    public class RequestMacroInstanceOccurencesMessage : RequestMessage<RequestMacroInstanceOccurencesResult>
    {
        public clsMacroVorlage Template { get; }

        public RequestMacroInstanceOccurencesMessage(clsMacroVorlage template)
        {
            Template = template;
        }
    }

    public class RequestMacroInstanceOccurencesResult
    {
        public int TotalCount { get; }

        /// <summary>
        /// A null argument makes the loop below throw.
        /// </summary>
        public Dictionary<EditorPageWrapper, int> PageCounts { get; } = new();

        public RequestMacroInstanceOccurencesResult(Dictionary<EditorPageWrapper, int> pageCounts)
        {
            PageCounts = pageCounts;

            // Sums every page's value once, so counts 3 and 2 give TotalCount 5; an empty
            // dictionary gives 0.
            foreach (var pageCount in PageCounts)
            {
                TotalCount += pageCount.Value;
            }
        }
    }
}
