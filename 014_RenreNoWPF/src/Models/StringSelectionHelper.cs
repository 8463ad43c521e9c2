/*
 * String choice with a selection flag that notifies on change; the string itself is fixed at
 * construction.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace RenreNo.WPF.Models
{
    public class StringSelectionHelper(string selectionValue, bool isSelected = false) : ObservableObject
    {
        private bool _IsSelected = isSelected;

        public string SelectionValue { get; } = selectionValue;

        public bool IsSelected
        {
            get => _IsSelected;
            set => SetProperty(ref _IsSelected, value);
        }



    }
}
