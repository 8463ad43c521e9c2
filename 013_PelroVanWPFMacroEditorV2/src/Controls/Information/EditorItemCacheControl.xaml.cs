/*
 * Lists the contents of an editor item cache, given through the EditorItemCache dependency
 * property, as WPF collection views. There is one view each for data-configuration items, macros,
 * IO items and IO connections, plus one that combines the first three. LoadData copies the cache
 * dictionaries' values into new lists and wraps each list in its default view. It runs when the
 * control loads, when the reload button is clicked and each time the control becomes visible.
 * Because the lists are copies, later changes to the cache appear only after the next load.
 */
using PelroVan.WPF.MacroEditorV2.Models;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;

namespace PelroVan.WPF.MacroEditorV2.Controls.Information
{

    public partial class EditorItemCacheControl : UserControl, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler? PropertyChanged;

        private ICollectionView _DataKonfigData;
        public ICollectionView DataKonfigData
        {
            get => _DataKonfigData;
            set => SetProperty(ref _DataKonfigData, value, propertyName: nameof( DataKonfigData));

        }

        private ICollectionView _MacroData;
        public ICollectionView MacroData
        {
            get => _MacroData;
            set => SetProperty(ref _MacroData, value);
        }

        private ICollectionView _IOData;
        public ICollectionView IOData
        {
            get => _IOData;
            set => SetProperty(ref _IOData, value);
        }

        private ICollectionView _IOConnectionData;
        public ICollectionView IOConnectionData
        {
            get => _IOConnectionData;
            set => SetProperty(ref _IOConnectionData, value);
        }

        private ICollectionView _AllData;
        public ICollectionView AllData
        {
            get => _AllData;
            set => SetProperty(ref _AllData, value);
        }

        public EditorItemCacheControl()
        {
            InitializeComponent();
        }

        private void Control_Loaded(object sender, RoutedEventArgs e)
        {
            LoadData();
        }

        private void Reload_Button_Click(object sender, RoutedEventArgs e)
        {
            LoadData();
        }

        private void LoadData()
        {
            // With no cache set this does nothing and the views keep their previous values; a
            // later load, reload or visibility change fills them.
            if (EditorItemCache is not EditorItemCache itemCache) return;

            var dk = itemCache.DataKonfigData.Values.ToList();
            var macros = itemCache.MacroData.Values.ToList();
            var io = itemCache.IOData.Values.ToList();

            // AllData holds data-configuration items first, then macros, then IO items;
            // connections are not part of it.
            var all = new List<DataItemBase>();
            all.AddRange(dk);
            all.AddRange(macros);
            all.AddRange(io);

            // Each call passes freshly built lists, so GetDefaultView returns new view objects,
            // SetProperty sees a changed reference, and bindings are notified.
            DataKonfigData = CollectionViewSource.GetDefaultView(dk);
            MacroData = CollectionViewSource.GetDefaultView(macros);
            IOData = CollectionViewSource.GetDefaultView(io);
            AllData = CollectionViewSource.GetDefaultView(all);

            IOConnectionData = CollectionViewSource.GetDefaultView(itemCache.ConnectionData.Values.ToList());

            // Only this view is refreshed explicitly; the others rely on the change notifications
            // raised by their setters.
            DataKonfigData.Refresh();
        }
        public EditorItemCache EditorItemCache
        {
            get => (EditorItemCache)GetValue(EditorCacheProperty);
            set => SetValue(EditorCacheProperty, value);
        }
        public static readonly DependencyProperty EditorCacheProperty = DependencyProperty.Register(
                nameof( EditorItemCache),
                typeof( EditorItemCache),
                typeof(EditorItemCacheControl),
                new PropertyMetadata(
                    null,
                    new PropertyChangedCallback(EditorCachePropertyChanged)
                ));

        static void EditorCachePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Assigning the cache only writes a trace line; the views are filled by LoadData, not
            // here.
            if (d is EditorItemCacheControl c && e.NewValue is EditorItemCache datas)
            {
                Trace.TraceInformation("EditorItemCache was set");
            }
        }

        protected void SetProperty<T>(ref T property, T value, [CallerMemberName] string propertyName = "")
        {
            try
            {
                // Equal values return early without raising PropertyChanged. Any exception from
                // the assignment or from a PropertyChanged handler is caught and written to debug
                // output instead of reaching the caller.
                if (EqualityComparer<T>.Default.Equals(property, value)) return;
                property = value;
                OnPropertyChanged(propertyName);

            }
            catch ( Exception ex)
            {
                Debug.WriteLine( ex);
            }
        }

        protected void OnPropertyChanged([CallerMemberName] string property = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(property));
        }

        private void Control_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // e.NewValue is a boxed bool. Only a change to visible reloads the data; hiding the
            // control keeps the current views.
            if (e.NewValue is true) LoadData();
        }

        private void ScrollViewer_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            // Builds a new MouseWheelEvent with the same device, timestamp, delta and original
            // source, and raises it from the ScrollViewer itself. Marking the preview event
            // handled then stops the original wheel event from being processed further.
            var eventArg = new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
            {
                RoutedEvent = MouseWheelEvent,
                Source = e.Source
            };

            var scrollViewer = (ScrollViewer)sender;
            scrollViewer.RaiseEvent(eventArg);

            e.Handled = true;
        }
    }
}
