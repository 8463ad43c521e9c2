/*
 * Keeps a text with bracketed tags in TagString, along with a list of the tags found in it. That
 * list is rebuilt whenever TagString changes, through the view model's own PropertyChanged event.
 * ToggleTag removes a tag the text holds, or adds it and rewrites the tag block, and that
 * assignment in turn refreshes the found list.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using RenreNo.WPF.Business.Visual;
using RenreNo.WPF.Models;
using SiMon_Common.Utility;
using RenreNo.WPF.Interfaces;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows.Data;
using System.Windows.Input;

namespace RenreNo.WPF.ViewModels;

public partial class TagBubbleViewModel : ObservableObject
{
    /// <summary>
    /// A null existingTags list gives HasExistingTags false. Both views wrap the list objects
    /// themselves, so the lists are later changed in place rather than replaced.
    /// </summary>
    public TagBubbleViewModel(string stringWithTags, List<TagHelper> existingTags)
    {
        this._StringWithTags = stringWithTags;
        this._TagString = stringWithTags;
        this._ExistingTags = existingTags;
        this._HasExistingTags = existingTags?.Count > 0;
        this.FoundTagsView = CollectionViewSource.GetDefaultView(this._FoundTags);
        this.ExistingTagsView = CollectionViewSource.GetDefaultView(this._ExistingTags);
        this.PropertyChanged += TagBubbleViewModel_PropertyChanged;

        // on startup find tags
        this.UpdateFoundTags();
    }

    private void TagBubbleViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        switch (e.PropertyName)
        {
            case nameof(this.TagString):
                this.UpdateFoundTags();
                break;
        }
    }

    private readonly string _StringWithTags;
    [ObservableProperty]
    [NotNull]
    private string _TagString;

    private readonly List<TagHelper> _FoundTags = new();
    [ObservableProperty]
    private ICollectionView _FoundTagsView;

    private readonly List<TagHelper> _ExistingTags = new();
    [ObservableProperty]
    private ICollectionView _ExistingTagsView;
    [ObservableProperty]
    private bool _HasExistingTags;
    [ObservableProperty]
    private bool _HasFoundTags;


    public ICommand UpdateFoundTagsCommand
    {
        get => new RelayCommand(UpdateFoundTags);
    }

    public ICommand ToggleTagCommand
    {
        get => new RelayCommand<TagHelper>(ToggleTag);
    }
    
    /// <summary>
    /// The list is cleared and refilled in place because FoundTagsView wraps this object, and
    /// Refresh is needed because a List raises no change notifications. Each found tag gets count
    /// 1, and a null result leaves the list empty with HasFoundTags false.
    /// </summary>
    private void UpdateFoundTags()
    {
        this._FoundTags.Clear();

        List<string> tags = TagFinder.FindTags(this.TagString);
        if (tags != null)
            this._FoundTags.AddRange(tags.Select(x => new TagHelper(x, count: 1)));

        this.HasFoundTags = tags?.Count > 0;
        
        this.FoundTagsView?.Refresh();
    }

    private void ToggleTag(TagHelper item)
    {
        if (item == null) return;

        string tag = item.Tag;

        // remove the tag when the text already holds it
        if (TagFinder.ContainsTag(this.TagString, tag))
        {
            this.TagString = TagFinder.RemoveTagIfExists(this.TagString, tag);
        }
        else
        {
            // otherwise add it and rebuild the sorted tag block
            List<string> tags = TagFinder.FindTags(this.TagString) ?? new List<string>();
            tags.Add(tag);
            IOrderedEnumerable<string> sortedTags = tags.OrderBy(x => x);
            IEnumerable<string> bracketedTags = sortedTags.Select(x => "[" + x + "]");
            string textWithoutTags = TagFinder.RemoveTags(this.TagString);
            // For example, if FindTags yields b and RemoveTags yields note, toggling a gives
            // note[a][b]. The assignment raises PropertyChanged and so reruns UpdateFoundTags.
            this.TagString = textWithoutTags + string.Join("", bracketedTags);
        }
    }
}
