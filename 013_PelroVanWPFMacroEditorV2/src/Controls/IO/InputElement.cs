/*
 * A 16-high input connector at least 40 wide. Its root grid routes mouse-down through a
 * right-button filter and sends hover events straight to the shared IOElement handlers.
 */
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Controls.IO
{
    [DebuggerDisplay("Macro IO Input")]
    public class InputElement : IOElement
    {
        public InputElement(bool isReadOnly = false) : base(isReadOnly)
        {
            Height = 16;
            MinWidth = 40;

            IOElementType = IOElementType.Input;
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            if (Template.FindName("PART_RootContainer", this) is Grid ContentGrid)
            {
                ContentGrid.MouseDown += InputElementMouseDownHandler;
                ContentGrid.MouseEnter += IOElementMouseEnterHandler;
                ContentGrid.MouseLeave += IOElementMouseLeaveHandler;
            }
        }

        public override Point GetIOConnectorPoint()
        {
            // Eight units in from the left edge and halfway down the 16-unit height.
            return new Point(8, 8);
        }

        private void InputElementMouseDownHandler(object sender, MouseButtonEventArgs e)
        {
            // Right-button presses end here; other presses go to the base handler, which also
            // applies the read-only check.
            if (e.ChangedButton == MouseButton.Right)
                return;

            IOElementMouseDownHandler(sender, e);
        }
    }
}
