/*
 * Holds no data; the event itself is the request.
 */
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class OpenCacheAnalysisWindowEventArgs : EventArgs
    {
    }
}
