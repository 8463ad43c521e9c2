// Stand-in for the Dragablz package: only the members SiMon uses.
// 013 EditorPageInterTabClient implements IInterTabClient (new window for a torn-out page tab); the view models expose it
// as InterTabClient for a TabablzControl's InterTabController. Tabs are not dragged here: TabablzControl is a plain TabControl.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://dragablz.net/winfx/xaml/dragablz", "Dragablz")]
[assembly: XmlnsPrefix("http://dragablz.net/winfx/xaml/dragablz", "dragablz")]

namespace Dragablz
{
    public enum TabEmptiedResponse
    {
        CloseWindowOrLayoutBranch
    }

    /// <summary>Window and tab control that take a torn-out tab.</summary>
    public interface INewTabHost<out TElement> where TElement : UIElement
    {
        TElement Container { get; }

        TabablzControl TabablzControl { get; }
    }

    public class NewTabHost<TElement> : INewTabHost<TElement> where TElement : UIElement
    {
        public NewTabHost(TElement container, TabablzControl tabablzControl)
        {
            Container = container;
            TabablzControl = tabablzControl;
        }

        public TElement Container { get; }

        public TabablzControl TabablzControl { get; }
    }

    public interface IInterTabClient
    {
        INewTabHost<Window> GetNewHost(IInterTabClient interTabClient, object partition, TabablzControl source);

        TabEmptiedResponse TabEmptiedHandler(TabablzControl tabControl, Window window);
    }

    /// <summary>Links a TabablzControl to the client that makes new windows for torn-out tabs.</summary>
    public class InterTabController : FrameworkElement
    {
        public static readonly DependencyProperty InterTabClientProperty =
            DependencyProperty.Register(nameof(InterTabClient), typeof(IInterTabClient), typeof(InterTabController), new PropertyMetadata(null));

        public IInterTabClient InterTabClient
        {
            get => (IInterTabClient)GetValue(InterTabClientProperty);
            set => SetValue(InterTabClientProperty, value);
        }

        public string Partition { get; set; }
    }

    public class TabablzControl : TabControl
    {
        public static readonly DependencyProperty InterTabControllerProperty =
            DependencyProperty.Register(nameof(InterTabController), typeof(InterTabController), typeof(TabablzControl), new PropertyMetadata(null));

        public InterTabController InterTabController
        {
            get => (InterTabController)GetValue(InterTabControllerProperty);
            set => SetValue(InterTabControllerProperty, value);
        }
    }
}
