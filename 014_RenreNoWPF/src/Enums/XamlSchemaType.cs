namespace RenreNo.WPF.Enums;

/// <summary>
/// Screen kinds: WPF, Xamarin or Avalonia XAML.
/// </summary>
public enum XamlSchemaType
{
    WPFXamlSchema,
    XamarinXamlSchema,
    AvaloniaXamlSchema,
}
