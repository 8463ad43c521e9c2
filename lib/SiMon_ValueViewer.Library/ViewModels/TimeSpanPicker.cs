/*
 * Holds the time range a diagram shows, by default the day before the instance was created, plus
 * the WPF brushes and shadow colour of its picker; every setter raises PropertyChanged for bound
 * views.
 */
using System.Windows.Media;
using CommunityToolkit.Mvvm.ComponentModel;

namespace SiMon_ValueViewer.Library.ViewModels;

/// <summary>The time range a diagram shows, with the colours of its picker.</summary>
public class TimeSpanPicker : ObservableObject
{
    /// <summary>
    /// Nothing here keeps From before To; the setters accept any pair.
    /// </summary>
    private DateTime _From = DateTime.Now.AddDays(-1);
    private DateTime _To = DateTime.Now;
    private Brush _BackgroundColor = Brushes.Transparent;
    private Brush _BorderColor = Brushes.Gray;
    private Brush _TextColor = Brushes.Black;
    private Color _ShadowColor = Colors.Gray;

    public DateTime From { get => _From; set => SetProperty(ref _From, value); }
    public DateTime To { get => _To; set => SetProperty(ref _To, value); }
    public Brush BackgroundColor { get => _BackgroundColor; set => SetProperty(ref _BackgroundColor, value); }
    public Brush BorderColor { get => _BorderColor; set => SetProperty(ref _BorderColor, value); }
    public Brush TextColor { get => _TextColor; set => SetProperty(ref _TextColor, value); }
    public Color ShadowColor { get => _ShadowColor; set => SetProperty(ref _ShadowColor, value); }
}
