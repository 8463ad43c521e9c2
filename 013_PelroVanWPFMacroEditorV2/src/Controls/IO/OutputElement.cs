/*
 * A 16-high output connector, at least 40 wide, that carries an OutputDK value. It wires its root
 * grid's mouse events straight to the shared IOElement handlers and gives its tooltip this element
 * as DataContext.
 */
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Controls.IO
{
    [DebuggerDisplay("Macro IO Output")]
    public class OutputElement : IOElement, IOutputElement
    {
        private clsDataKonfig _OutputDK;

        public OutputElement(bool isReadOnly = false) : base(isReadOnly)
        {
            Height = 16;
            MinWidth = 40;

            IOElementType = IOElementType.Output;
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            if (Template.FindName("PART_RootContainer", this) is Grid ContentGrid)
            {
                ContentGrid.MouseDown += IOElementMouseDownHandler;
                ContentGrid.MouseEnter += IOElementMouseEnterHandler;
                ContentGrid.MouseLeave += IOElementMouseLeaveHandler;

                if (ContentGrid.ToolTip is ToolTip tooltip)
                    tooltip.DataContext = this;
            }
        }

        public override Point GetIOConnectorPoint()
        {
            // Halfway down the 16-unit height and 32 in from the left, inside the 40-unit minimum
            // width.
            return new Point(32, 8);
        }

        public clsDataKonfig OutputDK
        {
            get => _OutputDK;
            // SetProperty stores the value and raises change notification for bindings on
            // OutputDK.
            set => SetProperty(ref _OutputDK, value);
        }
    }
}
