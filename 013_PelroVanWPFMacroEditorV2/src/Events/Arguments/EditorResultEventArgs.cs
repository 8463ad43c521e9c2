/*
 * Event data that carries a clsCacheBase and an EditorItemCache together. Each is stored as passed
 * and cannot be replaced afterwards.
 */
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Models;
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class EditorResultEventArgs : EventArgs
    {
        public EditorResultEventArgs(clsCacheBase simonCache, EditorItemCache itemCache)
        {
            this.SiMonCache = simonCache;
            this.ItemCache = itemCache;
        }

        public EditorItemCache ItemCache { get; }

        public clsCacheBase SiMonCache { get; }
    }
}
