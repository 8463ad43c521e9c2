using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;

namespace PelroVan.WPF.Controls;

/// <summary>
/// Lists the host log messages of a cache (clsCacheBase.HostLogs). The check box asks the host to
/// push its log by writing the data point xNetPushHostLogs through the push service; the close
/// button (shown when HasCloseButton) raises <see cref="WantsToClose"/>.
/// </summary>
public class HostLogControl : UserControl
{
    public static readonly DependencyProperty HasCloseButtonProperty = DependencyProperty.Register(
        nameof(HasCloseButton), typeof(bool), typeof(HostLogControl), new PropertyMetadata(false, (d, e) => ((HostLogControl)d)._CloseButton.Visibility = (bool)e.NewValue ? Visibility.Visible : Visibility.Collapsed));

    private readonly Button _CloseButton = new() { Content = "X", Width = 24, Visibility = Visibility.Collapsed };

    public event EventHandler WantsToClose;

    public HostLogControl(clsCacheBase cache, IDataKonfigPushService pushService)
    {
        var push = new CheckBox { Content = "Host log", VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(5) };
        push.Checked += (s, e) => { if (cache.xNetPushHostLogs != null) pushService.PushDataKonfigValue(cache.xNetPushHostLogs, 1); };
        push.Unchecked += (s, e) => { if (cache.xNetPushHostLogs != null) pushService.PushDataKonfigValue(cache.xNetPushHostLogs, 0); };
        _CloseButton.Click += (s, e) => WantsToClose?.Invoke(this, EventArgs.Empty);

        var header = new DockPanel();
        DockPanel.SetDock(_CloseButton, Dock.Right);
        header.Children.Add(_CloseButton);
        header.Children.Add(push);

        var list = new ListBox { ItemsSource = cache.HostLogs };
        var text = new FrameworkElementFactory(typeof(TextBlock));
        text.SetBinding(TextBlock.TextProperty, new MultiBinding
        {
            StringFormat = "{0:G} {1}{2}",
            Bindings = { new Binding(nameof(clsHostLogMessage.Timestamp)), new Binding(nameof(clsHostLogMessage.Prefix)), new Binding(nameof(clsHostLogMessage.Message)) }
        });
        list.ItemTemplate = new DataTemplate { VisualTree = text };

        var panel = new DockPanel();
        DockPanel.SetDock(header, Dock.Top);
        panel.Children.Add(header);
        panel.Children.Add(list);
        Content = panel;
    }

    public bool HasCloseButton { get => (bool)GetValue(HasCloseButtonProperty); set => SetValue(HasCloseButtonProperty, value); }
}
