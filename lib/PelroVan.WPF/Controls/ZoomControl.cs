using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace PelroVan.WPF.Controls;

/// <summary>
/// Shows its content scaled and moved by a render transform: Zoom/Pan from gestures, Fill to fit,
/// ZoomToElement to centre a named (or tagged) element with a highlighting border around it.
/// Ctrl+F raises <see cref="OpenSearchBarEvent"/>.
/// </summary>
public class ZoomControl : ContentControl
{
    private readonly ScaleTransform _Scale = new();
    private readonly TranslateTransform _Translate = new();
    private readonly Border _Highlight = new() { BorderBrush = Brushes.Red, BorderThickness = new Thickness(3), IsHitTestVisible = false, Visibility = Visibility.Collapsed, HorizontalAlignment = HorizontalAlignment.Left, VerticalAlignment = VerticalAlignment.Top };
    private readonly ContentPresenter _Presenter = new();

    public event EventHandler OpenSearchBarEvent;

    public ZoomControl()
    {
        ClipToBounds = true;
        Focusable = true;
        _Presenter.RenderTransform = new TransformGroup { Children = { _Scale, _Translate } };
        _Presenter.RenderTransformOrigin = new Point(0, 0);
        var grid = new Grid();
        grid.Children.Add(_Presenter);
        grid.Children.Add(_Highlight);
        Template = null;
        AddVisualChild(grid);
        _Root = grid;
        PreviewKeyDown += (s, e) =>
        {
            if (e.Key == Key.F && Keyboard.Modifiers.HasFlag(ModifierKeys.Control))
            {
                OpenSearchBarEvent?.Invoke(this, EventArgs.Empty);
                e.Handled = true;
            }
        };
    }

    private readonly Grid _Root;

    protected override int VisualChildrenCount => 1;
    protected override Visual GetVisualChild(int index) => _Root;

    protected override Size MeasureOverride(Size constraint) { _Root.Measure(constraint); return _Root.DesiredSize; }
    protected override Size ArrangeOverride(Size arrangeBounds) { _Root.Arrange(new Rect(arrangeBounds)); return arrangeBounds; }

    protected override void OnContentChanged(object oldContent, object newContent)
    {
        base.OnContentChanged(oldContent, newContent);
        _Presenter.Content = newContent;
    }

    /// <summary>Scales by the factors in <paramref name="scale"/> around <paramref name="center"/> (control coordinates).</summary>
    public void Zoom(Point center, Vector scale)
    {
        double newX = _Scale.ScaleX * scale.X, newY = _Scale.ScaleY * scale.Y;
        _Translate.X = center.X - (center.X - _Translate.X) * scale.X;
        _Translate.Y = center.Y - (center.Y - _Translate.Y) * scale.Y;
        _Scale.ScaleX = newX;
        _Scale.ScaleY = newY;
    }

    public void Pan(Vector translation)
    {
        _Translate.X += translation.X;
        _Translate.Y += translation.Y;
    }

    /// <summary>Scales the content so it fits into the control; keeps the aspect ratio when <paramref name="uniform"/>.</summary>
    public void Fill(bool uniform)
    {
        if (_Presenter.ActualWidth <= 0 || _Presenter.ActualHeight <= 0 || ActualWidth <= 0 || ActualHeight <= 0) return;
        double sx = ActualWidth / _Presenter.ActualWidth, sy = ActualHeight / _Presenter.ActualHeight;
        if (uniform) sx = sy = Math.Min(sx, sy);
        _Scale.ScaleX = sx;
        _Scale.ScaleY = sy;
        _Translate.X = (ActualWidth - _Presenter.ActualWidth * sx) / 2;
        _Translate.Y = (ActualHeight - _Presenter.ActualHeight * sy) / 2;
    }

    /// <summary>
    /// Centres the element whose Name (or Tag, when <paramref name="searchByTag"/>) equals
    /// <paramref name="targetName"/> at <paramref name="zoom"/>; marks it when <paramref name="highlight"/>.
    /// Returns False when no such element is in the content.
    /// </summary>
    public bool ZoomToElement(string targetName, double zoom, bool searchByTag, bool highlight)
    {
        var target = FindElement(_Presenter, targetName, searchByTag);
        if (target == null) return false;
        if (zoom <= 0) zoom = 1;
        var bounds = target.TransformToAncestor(_Presenter).TransformBounds(new Rect(target.RenderSize));
        _Scale.ScaleX = _Scale.ScaleY = zoom;
        _Translate.X = ActualWidth / 2 - (bounds.X + bounds.Width / 2) * zoom;
        _Translate.Y = ActualHeight / 2 - (bounds.Y + bounds.Height / 2) * zoom;
        if (highlight)
        {
            _Highlight.Margin = new Thickness(bounds.X * zoom + _Translate.X, bounds.Y * zoom + _Translate.Y, 0, 0);
            _Highlight.Width = bounds.Width * zoom;
            _Highlight.Height = bounds.Height * zoom;
            _Highlight.Visibility = Visibility.Visible;
        }
        return true;
    }

    public void HideHighlightingBorder() => _Highlight.Visibility = Visibility.Collapsed;

    private static FrameworkElement FindElement(DependencyObject parent, string name, bool byTag)
    {
        for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
        {
            var child = VisualTreeHelper.GetChild(parent, i);
            if (child is FrameworkElement fe && (byTag ? string.Equals(fe.Tag?.ToString(), name) : fe.Name == name)) return fe;
            var found = FindElement(child, name, byTag);
            if (found != null) return found;
        }
        return null;
    }
}
