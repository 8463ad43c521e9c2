/*
 * Wraps a changeable item for a selectable list, with a display identifier, flags and tags. The
 * toolkit generates notifying properties from the annotated fields.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;
using System.Collections.Generic;

namespace RenreNo.WPF.Models
{
    public partial class SelectionHelper : ObservableObject
    {
        [ObservableProperty]
        private IDevOpsChangeable _Item;
        [ObservableProperty]
        private string _DisplayIdentifier;
        [ObservableProperty]
        private bool _IsSelected;
        [ObservableProperty]
        private bool _IsAdditionalOption1Set;
        [ObservableProperty]
        private string _AdditionalDisplayValue = "";

        public List<string> Tags { get; } = [];


        public SelectionHelper(IDevOpsChangeable item, bool isSelected = false, IEnumerable<string>? tags = null)
        {
            // Fields are set directly, so no notifications fire here; DisplayIdentifier is read
            // from the item once and isn't updated if Item changes.
            _Item = item;
            _IsSelected = isSelected;
            _DisplayIdentifier = item.GetIdentifier();
            if (tags is not null)
                Tags.AddRange(tags);
        }
    }
}
