using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using RenreNo.WPF.ViewModels;

namespace RenreNo.WPF.Views;

/// <summary>
/// The plainest view of an editor's view model: its name, its latest log line and its activity log.
/// </summary>
public class ViewModelView : UserControl
{
    public static readonly DataTemplate Template = new() { VisualTree = new FrameworkElementFactory(typeof(ViewModelView)) };

    public ViewModelView()
    {
        var header = new TextBlock { FontSize = 18, Margin = new Thickness(8) };
        header.SetBinding(TextBlock.TextProperty, new Binding { Converter = TypeNameConverter.Instance });

        var latest = new TextBlock { Margin = new Thickness(8, 0, 8, 8) };
        latest.SetBinding(TextBlock.TextProperty, new Binding($"{nameof(DevOpsViewModelBase.LatestLogItem)}.StringValue"));

        var log = new ListBox { DisplayMemberPath = "StringValue" };
        log.SetBinding(ItemsControl.ItemsSourceProperty, new Binding(nameof(DevOpsViewModelBase.ActivityLog)));

        var panel = new DockPanel();
        DockPanel.SetDock(header, Dock.Top);
        DockPanel.SetDock(latest, Dock.Top);
        panel.Children.Add(header);
        panel.Children.Add(latest);
        panel.Children.Add(log);
        Content = panel;
    }

    private sealed class TypeNameConverter : IValueConverter
    {
        public static readonly TypeNameConverter Instance = new();
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) => value?.GetType().Name ?? "";
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) => Binding.DoNothing;
    }
}
