// Stand-in for the AvalonEdit package (assembly ICSharpCode.AvalonEdit): only the members SiMon uses.
// 010 shows text in PelroVan.WPF's BindableAvalonEditor (IsReadOnly, Text, ScrollToLine), an AvalonEdit TextEditor.
// Here the editor keeps its text and raises TextChanged; it does not draw or scroll.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://icsharpcode.net/sharpdevelop/avalonedit", "ICSharpCode.AvalonEdit")]
[assembly: XmlnsPrefix("http://icsharpcode.net/sharpdevelop/avalonedit", "avalonEdit")]

namespace ICSharpCode.AvalonEdit
{
    public class TextEditor : Control
    {
        private string _Text = string.Empty;

        public static readonly DependencyProperty IsReadOnlyProperty =
            DependencyProperty.Register(nameof(IsReadOnly), typeof(bool), typeof(TextEditor), new FrameworkPropertyMetadata(false));

        public event EventHandler TextChanged;

        public bool IsReadOnly
        {
            get => (bool)GetValue(IsReadOnlyProperty);
            set => SetValue(IsReadOnlyProperty, value);
        }

        public string Text
        {
            get => _Text;
            set
            {
                if (_Text == (value ?? string.Empty)) return;
                _Text = value ?? string.Empty;
                OnTextChanged(EventArgs.Empty);
            }
        }

        protected virtual void OnTextChanged(EventArgs e) => TextChanged?.Invoke(this, e);

        /// <summary>Brings the line into view (1-based); without a view nothing moves.</summary>
        public void ScrollToLine(int line)
        {
        }
    }
}
