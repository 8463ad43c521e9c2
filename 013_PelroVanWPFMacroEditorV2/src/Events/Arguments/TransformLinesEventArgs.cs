/*
 * Event data carrying the TransformLineMode that tells handlers how lines are to be transformed.
 */
using PelroVan.WPF.MacroEditorV2.Enums;
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class TransformLinesEventArgs : EventArgs
    {
        public TransformLinesEventArgs(TransformLineMode mode)
        {
            this.Mode = mode;
        }

        public TransformLineMode Mode { get; }
    }
}
