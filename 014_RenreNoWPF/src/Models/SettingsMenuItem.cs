/*
 * Named settings entry whose untyped selected choice raises change notification; Name and
 * Description do not notify.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace RenreNo.WPF.Models
{
    public class SettingsMenuItem : ObservableObject
    {
        private object _SelectedChoice = default!;

        public string Name { get; set; } = default!;
        public string Description { get; set; } = default!;
        public object SelectedChoice
        {
            get => _SelectedChoice;
            set => SetProperty(ref _SelectedChoice, value);
        }
    }
}
