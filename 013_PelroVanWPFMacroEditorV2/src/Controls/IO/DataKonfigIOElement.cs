/*
 * A small 24-by-24 connector whose direction the caller picks through ioType instead of the class
 * fixing it. Its root grid's mouse events go straight to the shared IOElement handlers, and no
 * tooltip is wired.
 */
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Controls.Base;

namespace PelroVan.WPF.MacroEditorV2.Controls.IO
{
    [DebuggerDisplay("DK IO, type: {IOElementType}")]
    public class DataKonfigIOElement : IOElement
    {
        public DataKonfigIOElement(IOElementType ioType, bool isReadOnly = false) : base(isReadOnly)
        {
            Width = 24;
            Height = 24;

            IOElementType = ioType;
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            
            if (Template.FindName("PART_RootContainer", this) is Grid ContentGrid)
            {
                ContentGrid.MouseDown += IOElementMouseDownHandler;
                ContentGrid.MouseEnter += IOElementMouseEnterHandler;
                ContentGrid.MouseLeave += IOElementMouseLeaveHandler;
            }
        }
        
        public override Point GetIOConnectorPoint()
        {
            // This is the centre of the 24-by-24 size set in the constructor.
            return new Point(12, 12);
        }
    }
}
