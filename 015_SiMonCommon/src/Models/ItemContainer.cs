using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;

namespace SiMon_Common.Models
{
    /// <summary>
    /// Container used to provide a user interface element with additional object information
    /// </summary>
    public partial class ItemContainer<TItem> : ObservableObject
    {
        /// <summary>
        /// The item that is contained
        /// </summary>
        public TItem Item { get; }

        /// <summary>
        /// Name used for displaying purposes
        /// </summary>
        [ObservableProperty]
        private string _DisplayName = string.Empty;

        /// <summary>
        /// More description for the item - could be a tooltip for example
        /// </summary>
        [ObservableProperty]
        private string _Description = string.Empty;

        /// <summary>
        /// Whether the item is selected
        /// </summary>
        [ObservableProperty]
        private bool _IsSelected = false;

        /// <summary>
        /// Used for ordering elements
        /// </summary>
        [ObservableProperty]
        private int _OrderId;

        /// <summary>
        /// Create a container with a default display name
        /// </summary>
        /// <param name="item">Item that is contained</param>
        public ItemContainer(TItem item, string displayName = "", string description = "")
        {
            // Item has no setter, so a container always wraps the object it was built with;
            // showing another item needs a new container.
            Item = item;
            // These go through the generated properties, which raise PropertyChanged only when the
            // value differs, so the empty-string defaults raise nothing. OrderId stays 0 until
            // set.
            DisplayName = displayName;
            Description = description;
        }

        /// <summary>
        /// Select the container item
        /// </summary>
        [RelayCommand]
        private void Select() => IsSelected = true;

        /// <summary>
        /// Unselect the container item
        /// </summary>
        [RelayCommand]
        private void Unselect() => IsSelected = false;
    }
}
