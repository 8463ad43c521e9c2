/*
 * A 64-by-64 input connector whose template line is sized from LengthMultiplier as soon as the
 * template is applied. OnApplyTemplate hooks the root grid's mouse events to the shared IOElement
 * handlers, gives the tooltip this element as its DataContext, finds PART_Line and then calls
 * DrawLine. The line is sized only when the template supplies that part.
 */
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using SiMon_Classes;
using SiMon_Common.Extensions;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Controls.IO
{
    [DebuggerDisplay("Macro IO Input")]
    public class CustomInputElement : IOElement
    {
        private Grid? _Line;

        public CustomInputElement(bool isReadOnly = false) : base(isReadOnly)
        {
            IOElementType = IOElementType.Input;

            Width = 64;
            Height = 64;

            Loaded += Control_Loaded;
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            if (Template.FindName("PART_RootContainer", this) is Grid ContentGrid)
            {
                ContentGrid.MouseDown += InputElementMouseDownHandler;
                ContentGrid.MouseEnter += IOElementMouseEnterHandler;
                ContentGrid.MouseLeave += IOElementMouseLeaveHandler;

                if (ContentGrid.ToolTip is ToolTip tooltip)
                    tooltip.DataContext = this;
            }

            _Line = Template.FindName("PART_Line", this) as Grid;

            DrawLine();
        }

        /// <summary>
        /// The connector sits at the centre of the fixed 64-by-64 size set in the constructor.
        /// </summary>
        public override Point GetIOConnectorPoint()
        {
            return new Point(32, 32);
        }

        /// <summary>
        /// Right-button presses stop here; other presses go to the base handler, which also drops
        /// them when the element is read-only.
        /// </summary>
        private void InputElementMouseDownHandler(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Right)
                return;

            IOElementMouseDownHandler(sender, e);
        }

        private void Control_Loaded(object sender, RoutedEventArgs e)
        {
        }

        private void DrawLine()
        {
            if (_Line == null)
                return;

            // The line spans at most half the 64-wide control. A multiplier of 0.5 gives 16, so
            // the width is 16 and the right margin is 16. A multiplier of 1.5 gives 48, which is
            // out of range and becomes 0.
            double length = 32 * LengthMultiplier;
            if (length < 0 || length > 32)
                length = 0;

            // This only hides the connector line; nothing in this class shows it again.
            if (length.IsZero())
                IsConnectorLineVisible = false;

            _Line.Width =  length;
            _Line.Margin = new Thickness(0, 0, 32 - length, 0);
        }
    }
}
