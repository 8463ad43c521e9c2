using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Controls;

/// <summary>Small text badge (e.g. the connection state) whose tooltip carries the text.</summary>
public class TextToolTipControl : UserControl
{
    public static readonly DependencyProperty TextProperty = DependencyProperty.Register(
        nameof(Text), typeof(string), typeof(TextToolTipControl), new PropertyMetadata("", (d, e) => ((TextToolTipControl)d).ToolTip = e.NewValue));

    public string Text { get => (string)GetValue(TextProperty); set => SetValue(TextProperty, value); }
}
