/*
 * Bindable tag entry holding the tag text, a usage count and a selection flag, each raising change
 * notification when set through its property.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using System.Diagnostics;

namespace RenreNo.WPF.Models
{
    /// <summary>
    /// In the debugger an entry shows as, for example, Alarm (3), selected: False.
    /// </summary>
    [DebuggerDisplay("{Tag} ({TagCount}), selected: {IsSelected}")]
    public class TagHelper : ObservableObject
    {
        private string _Tag;
        private int _TagCount;
        private bool _IsSelected = false;

        public TagHelper(string tag, int count)
        {
            _Tag = tag;
            _TagCount = count;
        }

        public string Tag
        {
            get => _Tag;
            set => SetProperty(ref _Tag, value);
        }

        public int TagCount
        {
            get => _TagCount;
            set => SetProperty(ref _TagCount, value);
        }

        public bool IsSelected
        {
            get => _IsSelected;
            set => SetProperty(ref _IsSelected, value);
        }

    }
}
