/*
 * Event data for a segment movement: a SegmentMovementType and an optional offset Vector.
 */
using System;
using System.Windows;
using PelroVan.WPF.MacroEditorV2.Controls.Workspace;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class SegmentMovementEventArgs : EventArgs
    {
        public SegmentMovementEventArgs(SegmentMovementType movementType, Vector? movementVector = default)
        {
            this.MovementType = movementType;

            // When no vector is passed, MovementVector remains the zero vector (0,0), so handlers
            // cannot tell "no vector" apart from an explicit zero.
            if (movementVector.HasValue)
                this.MovementVector = movementVector.Value;
        }

        public SegmentMovementType MovementType { get; }

        public Vector MovementVector { get; }
    }
}
