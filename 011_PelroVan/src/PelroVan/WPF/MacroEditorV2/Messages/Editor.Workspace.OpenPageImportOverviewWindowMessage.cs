using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using System.Collections.Generic;
using System.Linq;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    /// <summary>
    /// Messages that requests the opening of the import overview window which gets displayed when the user wants to import
    /// a page from a cache file
    /// </summary>
    /// <param name="cache">The cache that the pages are imported from.</param>
    /// <param name="editorPageExport">Information about the pages that will be imported.</param>
    /// <param name="allMacroTemplatesSnames">All macro template names.</param>
    public class OpenPageImportOverviewWindowMessage(SiMon_Classes.clsCacheBase cache, EditorPageExport editorPageExport, List<string>? allMacroTemplatesSnames = null)
        : RequestMessage<PageImportResult>, SiMon_Common.Interfaces.IMessage
    {
        /// <summary>
        /// The cache that the pages are imported from.
        /// </summary>
        public SiMon_Classes.clsCacheBase Cache { get; } = cache;

        /// <summary>
        /// Contains all the information about the pages that will be imported
        /// </summary>
        public EditorPageExport EditorPageInformation { get; } = editorPageExport;

        /// <summary>
        /// All macro template names. Required if we want to detected macros with the same name
        /// </summary>
        public List<string> AllMacroTemplatesSnames { get; } = [.. allMacroTemplatesSnames ?? []];
    }
}
