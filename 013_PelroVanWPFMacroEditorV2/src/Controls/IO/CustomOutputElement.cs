/*
 * A 64-by-64 output connector that carries an OutputDK value and, once loaded, sizes its line and
 * turns its rotate transform. OnApplyTemplate wires the root grid's mouse events straight to the
 * base handlers and caches PART_LineGrid and PART_RotateTransform. Control_Loaded then reads both,
 * so it relies on the template being applied before Loaded runs. It skips either step whose part
 * is missing.
 */
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using SiMon_Classes;
using SiMon_Common.Extensions;
using PelroVan.WPF.MacroEditorV2.Controls.Base;
using PelroVan.WPF.MacroEditorV2.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Controls.IO
{
    [DebuggerDisplay("Macro IO Output")]
    public class CustomOutputElement : IOElement, IOutputElement
    {
        private Grid? _Line;
        private RotateTransform? _RotateTransform;
        private clsDataKonfig _OutputDK;

        public CustomOutputElement(bool isReadOnly = false) : base(isReadOnly)
        {
            IOElementType = IOElementType.Output;

            Width = 64;
            Height = 64;

            Loaded += Control_Loaded;
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            if (Template.FindName("PART_RootContainer", this) is Grid ContentGrid)
            {
                // Unlike the input variants, presses go straight to the base handler, which drops
                // right-button presses itself.
                ContentGrid.MouseDown += IOElementMouseDownHandler;
                ContentGrid.MouseEnter += IOElementMouseEnterHandler;
                ContentGrid.MouseLeave += IOElementMouseLeaveHandler;

                if (ContentGrid.ToolTip is ToolTip tooltip)
                    tooltip.DataContext = this;
            }

            _Line = Template.FindName("PART_LineGrid", this) as Grid;
            _RotateTransform = Template.FindName("PART_RotateTransform", this) as RotateTransform;
        }

        public override Point GetIOConnectorPoint()
        {
            return new Point(32, 32);
        }

        public clsDataKonfig OutputDK
        {
            get => _OutputDK;
            // SetProperty stores the value and raises change notification, so bindings on OutputDK
            // refresh.
            set => SetProperty(ref _OutputDK, value);
        }


        private void Control_Loaded(object sender, RoutedEventArgs e)
        {
            if (_Line != null)
            {
                // This is the same clamp as the custom input: a multiplier of 0.5 gives a 16-wide
                // line with a 16 right margin, and any multiplier above 1 or below 0 yields 0 and
                // hides the line.
                double length = 32 * LengthMultiplier;
                if (length < 0 || length > 32)
                    length = 0;

                if (length.IsZero())
                    IsConnectorLineVisible = false;

                _Line.Width =  length;
                _Line.Margin = new Thickness(0, 0, 32 - length, 0);
            }

            if (_RotateTransform != null)
            {
                // Adds a half turn and wraps once: Degree 90 gives 270, and Degree 200 gives 380
                // and then 20.
                int degree = Degree + 180;
                if (degree >= 360)
                    degree -= 360;

                _RotateTransform.Angle = degree;
            }
        }
    }
}
