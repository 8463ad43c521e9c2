/*
 * Bundles a page's metadata, its item cache and its DataKonfig and macro template lists into one
 * export object. The metadata and the cache are required.
 */
using Newtonsoft.Json;
using SiMon_Classes;
using System;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    /// <summary>
    /// All data required to distribute template packages
    /// </summary>
    public class EditorPageExport
    {
        public EditorPageInformation PageInformation { get; }
        public EditorItemCache ItemCache { get; }
        public List<clsDataKonfig> DataKonfigs { get; } = [];
        public List<EditorPageExportTemplateData> MacroTemplates { get; } = [];

        public EditorPageExport(EditorPageInformation pageInformation, EditorItemCache itemCache, List<clsDataKonfig> dataKonfigs, List<EditorPageExportTemplateData> macroTemplates)
        {
            PageInformation = pageInformation ?? throw new ArgumentNullException(nameof(pageInformation));
            ItemCache = itemCache  ?? throw new ArgumentNullException(nameof(itemCache));
            // Null lists become empty lists. Lists that are passed in are kept by reference, not
            // copied.
            DataKonfigs = dataKonfigs ?? [];
            MacroTemplates = macroTemplates ?? [];
        }
    }
}
