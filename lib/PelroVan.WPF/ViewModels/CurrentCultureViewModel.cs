using System.Globalization;
using CommunityToolkit.Mvvm.ComponentModel;

namespace PelroVan.WPF.ViewModels;

/// <summary>The culture the UI thread currently uses (name shown in the status bar).</summary>
public class CurrentCultureViewModel : ObservableObject
{
    public string CultureName => CultureInfo.CurrentUICulture.Name;

    public string DisplayName => CultureInfo.CurrentUICulture.NativeName;

    /// <summary>Reads the thread culture again (after it was changed).</summary>
    public void Refresh()
    {
        OnPropertyChanged(nameof(CultureName));
        OnPropertyChanged(nameof(DisplayName));
    }
}
