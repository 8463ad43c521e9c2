// Stand-in for the OxyPlot.Wpf package: only the members SiMon uses.
// PlotView (010 LineChart, BarChart, PieChart, simonDiagramm): Model, PlotMargins, ActualController, InvalidatePlot.
// The view attaches its PlotModel and updates it on InvalidatePlot like the real one; it draws nothing
// (no WPF render context), and tracker/zoom-rectangle/cursor calls do nothing.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using OxyPlot;

[assembly: XmlnsDefinition("http://oxyplot.org/wpf", "OxyPlot.Wpf")]
[assembly: XmlnsPrefix("http://oxyplot.org/wpf", "oxy")]

namespace OxyPlot.Wpf
{
    public class PlotView : Control, IPlotView
    {
        private readonly PlotController _DefaultController = new PlotController();

        public static readonly DependencyProperty ModelProperty =
            DependencyProperty.Register(nameof(Model), typeof(PlotModel), typeof(PlotView), new PropertyMetadata(null, OnModelChanged));

        public static readonly DependencyProperty ControllerProperty =
            DependencyProperty.Register(nameof(Controller), typeof(IPlotController), typeof(PlotView), new PropertyMetadata(null));

        public static readonly DependencyProperty PlotMarginsProperty =
            DependencyProperty.Register(nameof(PlotMargins), typeof(Thickness), typeof(PlotView), new PropertyMetadata(new Thickness(double.NaN)));

        public PlotModel Model
        {
            get => (PlotModel)GetValue(ModelProperty);
            set => SetValue(ModelProperty, value);
        }

        public IPlotController Controller
        {
            get => (IPlotController)GetValue(ControllerProperty);
            set => SetValue(ControllerProperty, value);
        }

        public Thickness PlotMargins
        {
            get => (Thickness)GetValue(PlotMarginsProperty);
            set => SetValue(PlotMarginsProperty, value);
        }

        public PlotModel ActualModel => Model;

        /// <summary>The Controller, or the view's own default controller when none is set.</summary>
        public IPlotController ActualController => Controller ?? _DefaultController;

        Model IView.ActualModel => ActualModel;

        IController IView.ActualController => ActualController;

        public OxyRect ClientArea => new OxyRect(0, 0, ActualWidth, ActualHeight);

        /// <summary>Updates the model (its data too when updateData is True).</summary>
        public void InvalidatePlot(bool updateData = true)
        {
            if (ActualModel is IPlotModel model)
            {
                lock (ActualModel.SyncRoot)
                {
                    model.Update(updateData);
                }
            }
            InvalidateVisual();
        }

        private static void OnModelChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var view = (PlotView)d;
            (e.OldValue as IPlotModel)?.AttachPlotView(null);
            (e.NewValue as IPlotModel)?.AttachPlotView(view);
            view.InvalidatePlot();
        }

        public void HideTracker()
        {
        }

        public void ShowTracker(TrackerHitResult trackerHitResult)
        {
        }

        public void HideZoomRectangle()
        {
        }

        public void ShowZoomRectangle(OxyRect rectangle)
        {
        }

        public void SetCursorType(CursorType cursorType)
        {
        }

        public void SetClipboardText(string text) => Clipboard.SetText(text);
    }
}
