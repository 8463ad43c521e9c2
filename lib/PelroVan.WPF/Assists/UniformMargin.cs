using System.Windows;

namespace PelroVan.WPF.Assists;

/// <summary>Attached margin shared by the elements of a form (bound as Margin="{Binding Path=(assist:UniformMargin.Uniform), ...}").</summary>
public static class UniformMargin
{
    public static readonly DependencyProperty UniformProperty = DependencyProperty.RegisterAttached(
        "Uniform", typeof(Thickness), typeof(UniformMargin),
        new FrameworkPropertyMetadata(new Thickness(5), FrameworkPropertyMetadataOptions.Inherits));

    public static Thickness GetUniform(DependencyObject element) => (Thickness)element.GetValue(UniformProperty);
    public static void SetUniform(DependencyObject element, Thickness value) => element.SetValue(UniformProperty, value);
}
