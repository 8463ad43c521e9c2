/*
 * Indexes the schemas held in the cache by the tags that TagFinder extracts from each schema's bez
 * text, and builds display groups for tags beginning with "#". Four maps stay in step: normalized
 * key to TagHelper, TagHelper to its schemas, schema to its TagHelpers, and group tag to its
 * XamlSchemaGroup. _CurrentTags and _SchemasWithoutGroupTags are kept as flat lists beside them.
 * UpdateAllTags rebuilds everything, while UpdateTagsForSchema undoes and redoes one schema's
 * links. Selection changes on tracked helpers are forwarded through TagSelectionChanged.
 */
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Utility;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System.ComponentModel;

namespace RenreNo.WPF.Services;

public class SchemasTagService : ISchemasTagService
{
    private const string _DefaultGroupName = "Default";

    /// <summary>
    /// Every TagHelper currently indexed, in first-seen order; the dictionaries are keyed by these
    /// same instances.
    /// </summary>
    internal readonly List<TagHelper> _CurrentTags = [];
    /// <summary>
    /// Schemas that carry no "#" tag, including untagged ones.
    /// </summary>
    internal readonly List<clsSchemaXAML> _SchemasWithoutGroupTags = [];
    internal readonly List<XamlSchemaGroup> _Groups = [];

    /// <summary>
    /// Keyed by GetTagHelperLookupKey, so " Pump" and "pump" share one TagHelper whose Tag keeps
    /// the first spelling seen.
    /// </summary>
    internal readonly Dictionary<string, TagHelper> _TagTags = [];
    internal readonly Dictionary<TagHelper, List<clsSchemaXAML>> _TagSchemas = [];
    internal readonly Dictionary<clsSchemaXAML, List<TagHelper>> _SchemaTags = [];
    internal readonly Dictionary<TagHelper, XamlSchemaGroup> _TagGroups = [];

    private readonly DevOpsCache _Cache;

    public SchemasTagService(DevOpsCache cache)
    {
        _Cache = cache;
    }

    public event EventHandler<TagHelper>? TagSelectionChanged;

    #region  

    public bool HasAnySchemaTags { get; private set; } = false;
    public bool HasAnyGroupTag { get; private set; } = false;

    /// <summary>
    /// Full rebuild: existing state is wiped first, tags are linked with group building switched
    /// off, and CreateSchemaGroups then makes one sorted group per "#" tag in a single pass.
    /// </summary>
    public void UpdateAllTags()
    {
        IEnumerable<clsSchemaXAML> schemaCollection = GetCollection();
        CleanTagsAndGroups();

        foreach (var schema in schemaCollection)
        {
            var name = schema.bez;
            var tags = TagFinder.FindTags(name);

            if (tags.Count == 0)
            {
                _SchemasWithoutGroupTags.Add(schema);
                continue;
            }

            HasAnySchemaTags = true;

            var anyGroupTag = tags.Any(IsGroupTag);

            // A schema tagged only with plain tags, such as "pump", still counts as ungrouped; one
            // tagged "#site" does not.
            if (!anyGroupTag)
                _SchemasWithoutGroupTags.Add(schema);

            foreach (var tag in tags)
            {
                // Passing false defers group creation to CreateSchemaGroups, so groups are built
                // once with sorted items instead of being appended to per schema.
                UpdateDictionariesAddTagForSchema(schema, tag, false);
            }
        }

        CreateSchemaGroups();
    }

    private void UpdateDictionariesAddTagForSchema(clsSchemaXAML schema, string tag, bool updateGroups = true)
    {
        // Look for a tag which has the same name as current tag or add a new one
        var tagHelper = GetOrAddTagHelper(tag);

        // Add or Update Link between tag and schema in dictionary _TagSchemas
        UpdateTagSchemasForSchema(schema, tagHelper);

        // Add or Update Link between tag and schema in dictionary _SchemaTags
        UpdateSchemaTagsForSchema(schema, tagHelper);

        if (updateGroups)
            AddOrUpdateGroupForSchema(schema, tagHelper);
    }

    /// <summary>
    /// An existing helper has TagCount raised by one on every call, so the count tracks how often
    /// the tag was linked. A new helper starts at 1, is subscribed for selection changes, and is
    /// added to both the key map and _CurrentTags.
    /// </summary>
    private TagHelper GetOrAddTagHelper(string tag)
    {
        var tags = _TagTags;
        var index = GetTagHelperLookupKey(tag);

        if (tags.TryGetValue(index, out TagHelper? value) && value != null)
        {
            value.TagCount += 1;
        }
        else
        {
            value = new TagHelper(tag, 1);
            value.PropertyChanged += TagHelper_PropertyChanged;

            tags[index] = value;
            _CurrentTags.Add(value);
        }

        return value;
    }

    /// <summary>
    /// Lower-cases and trims, so " #Site " becomes "#site"; the tag text stored on the helper is
    /// left unchanged.
    /// </summary>
    private string GetTagHelperLookupKey(string tag) => tag.ToLower().Trim();

    private void UpdateTagSchemasForSchema(clsSchemaXAML schema, TagHelper tagHelper)
    {
        if (_TagSchemas.TryGetValue(tagHelper, out List<clsSchemaXAML>? schemas))
        {
            schemas ??= [];

            if (!schemas.Contains(schema))
            {
                schemas.Add(schema);
            }
        }
        else
        {
            _TagSchemas[tagHelper] = [schema];
        }
    }

    private void UpdateSchemaTagsForSchema(clsSchemaXAML schema, TagHelper tagHelper)
    {
        if (_SchemaTags.TryGetValue(schema, out List<TagHelper>? tags))
        {
            tags ??= [];

            if (!tags.Contains(tagHelper))
            {
                tags.Add(tagHelper);
            }
        }
        else
        {
            _SchemaTags[schema] = [tagHelper];
        }
    }

    /// <summary>
    /// Returns false for a null schema, a blank tag, an unknown tag, or a tag with no schema list.
    /// The tag is normalized first, so case and surrounding spaces do not matter.
    /// </summary>
    public bool HasSchemaTag(clsSchemaXAML schema, string tag)
    {
        if (schema == null)
            return false;

        if (string.IsNullOrWhiteSpace(tag))
            return false;

        var lookupValue = GetTagHelperLookupKey(tag);
        if (!_TagTags.TryGetValue(lookupValue, out TagHelper? tagHelper) || tagHelper == null)
            return false;

        if (!_TagSchemas.TryGetValue(tagHelper, out List<clsSchemaXAML>? tagSchemas) || tagSchemas is null)
            return false;

        return tagSchemas.Contains(schema);
    }

    /// <summary>
    /// Incremental refresh for one schema whose name may have changed: the old links are undone
    /// first, then the current bez is parsed again and linked with groups updated in place.
    /// </summary>
    public void UpdateTagsForSchema(clsSchemaXAML schema)
    {
        if (_SchemaTags.TryGetValue(schema, out List<TagHelper>? tags))
        {
            foreach (var tagHelper in tags)
            {
                if (_TagSchemas.TryGetValue(tagHelper, out List<clsSchemaXAML>? schemas))
                {
                    // Removing the schema from the tag's list, and dropping the tag once that list
                    // is empty, keeps _CurrentTags limited to tags still in use. RemoveTagHelper
                    // also drops that tag's group.
                    tagHelper.TagCount -= 1;
                    schemas.Remove(schema);

                    if (_TagSchemas[tagHelper].Count == 0)
                    {
                        RemoveTagHelper(tagHelper);
                    }
                }

                if (_TagGroups.TryGetValue(tagHelper, out XamlSchemaGroup? group))
                {
                    // Reached only while the tag still has a group, meaning other schemas keep it
                    // alive; the schema's item is taken out of that group.
                    var item = group.GroupItems.FirstOrDefault(x => x.XamlSchema == schema);
                    if (item == null)
                        continue;

                    group.GroupItems.Remove(item);
                }
            }

            _SchemaTags[schema].Clear();
        }

        if (_SchemasWithoutGroupTags.Contains(schema))
            _SchemasWithoutGroupTags.RemoveAll(x => x == schema);

        var name = schema.bez;
        var tagList = TagFinder.FindTags(name);

        var addToSchemasWithout = false;
        if (tagList.Count == 0)
            addToSchemasWithout = true;

        var anyGroupTag = tagList.Any(IsGroupTag);
        if (!anyGroupTag)
            addToSchemasWithout = true;

        if (addToSchemasWithout)
            _SchemasWithoutGroupTags.Add(schema);

        foreach (var tag in tagList)
        {
            // Unlike the full rebuild, groups are updated here, so the schema is appended to the
            // end of an existing group rather than sorted in.
            UpdateDictionariesAddTagForSchema(schema, tag);
        }

        // Reflects all tags still in use, so it stays true while any schema still has a tag.
        HasAnySchemaTags = _CurrentTags.Count > 0;
    }
    #endregion

    #region FilterSchemas

    /// <summary>
    /// Group tags are ignored when filtering. With no plain tag selected every schema passes;
    /// otherwise the schema must carry all selected tags. For example, selecting "pump" and "valve"
    /// rejects a schema tagged only "pump".
    /// </summary>
    public bool IsSchemaSelectedByTags(clsSchemaXAML schema)
    {
        var selectedTags = GetSelectedTags(false);

        if (selectedTags.Count == 0)
            return true;

        if (!_SchemaTags.TryGetValue(schema, out List<TagHelper>? schemaTags))
            return false;

        if (schemaTags == null || schemaTags.Count == 0)
            return false;

        var found = true;
        foreach (var selectedTag in selectedTags)
        {
            if (!schemaTags.Contains(selectedTag))
            {
                found = false;
                break;
            }
        }

        return found;
    }

    #endregion
    #region Getter
    /// Gets a copy of current tags.
    public List<TagHelper> GetTags(bool includeGroupTags = true)
    {
        // ToList makes a new list, so callers can change it without touching _CurrentTags; the
        // TagHelper objects themselves are shared.
        IEnumerable<TagHelper> query = _CurrentTags;

        if (!includeGroupTags)
            query = query.Where(x => !IsGroupTag(x));

        return query.ToList();
    }

    /// Gets a copy of current selected tags.
    public List<TagHelper> GetSelectedTags(bool includeGroupTags = true)
    {
        IEnumerable<TagHelper> query = _CurrentTags.Where(x => x.IsSelected == true);

        if (!includeGroupTags)
            query = query.Where(x => !x.Tag.StartsWith("#"));

        return query.ToList();
    }

    /// Gets a list of all occured group tags which start with "#"
    public List<TagHelper> GetGroupTags()
    {
        return _CurrentTags.Where(IsGroupTag).ToList();
    }

    private static bool IsGroupTag(TagHelper tag) => IsGroupTag(tag.Tag);

    private static bool IsGroupTag(string tag) => tag.StartsWith("#");

    /// List of current groups
    public List<XamlSchemaGroup> GetGroups()
    {
        // Returns the live internal list, not a copy, so it changes on the next rebuild or
        // incremental update.
        return _Groups;
    }

    /// Gets a list of all schemas without group tag
    public List<clsSchemaXAML> GetSchemasWithoutGroupTags()
    {
        return _SchemasWithoutGroupTags;
    }
    #endregion

    /// Clean-up dictionaries
    public void CleanTagsAndGroups()
    {
        // Handlers are detached before the helpers are dropped, so discarded helpers no longer
        // raise TagSelectionChanged.
        foreach (var tag in _CurrentTags)
        {
            tag.PropertyChanged -= TagHelper_PropertyChanged;
        }

        _CurrentTags.Clear();
        _TagTags.Clear();

        // Inner lists and group item collections are emptied before being dropped, so any caller
        // still holding one sees it empty.
        foreach (var kvp in _SchemaTags)
            kvp.Value.Clear();

        _SchemaTags.Clear();

        foreach (var kvp in _TagSchemas)
            kvp.Value.Clear();

        _TagSchemas.Clear();

        CleanGroups();

        HasAnySchemaTags = false;
    }

    private void CleanGroups()
    {
        foreach (var group in _Groups)
            group.GroupItems.Clear();

        _Groups.Clear();
        _TagGroups.Clear();
        _SchemasWithoutGroupTags.Clear();
    }

    /// <summary>
    /// Unlinks a tag from every structure: both maps, the current list, its group if it had one,
    /// and its change handler.
    /// </summary>
    private void RemoveTagHelper(TagHelper tagHelper)
    {
        var key = GetTagHelperLookupKey(tagHelper.Tag);

        if (_TagSchemas.ContainsKey(tagHelper))
            _TagSchemas.Remove(tagHelper);

        if (_TagTags.ContainsKey(key))
            _TagTags.Remove(key);

        _CurrentTags.Remove(tagHelper);

        if (_TagGroups.ContainsKey(tagHelper))
        {
            var group = _TagGroups[tagHelper];
            _TagGroups.Remove(tagHelper);
            _Groups.Remove(group);
        }

        tagHelper.PropertyChanged -= TagHelper_PropertyChanged;
    }

    private static void AreTagsEqual(string t1, string t2) => string.Equals(t1, t2, StringComparison.OrdinalIgnoreCase);

    private void TagHelper_PropertyChanged(object? sender, PropertyChangedEventArgs e)
    {
        var tag = sender as TagHelper;
        if (tag == null)
            return;

        // Only IsSelected changes are forwarded; other property changes, such as TagCount, are
        // ignored.
        if (!string.Equals(e.PropertyName, nameof(tag.IsSelected)))
            return;

        RaiseTagSelectionChanged(tag);
    }

    private void RaiseTagSelectionChanged(TagHelper tag)
    {
        TagSelectionChanged?.Invoke(this, tag);
    }

    #region Group helpers
    private IEnumerable<clsSchemaXAML> GetCollection()
    {
        return _Cache.CachedSchemaXAML;
    }

    private void CreateSchemaGroups()
    {
        // Recomputed from the current tags, so a rebuild with no "#" tags sets it back to false.
        HasAnyGroupTag = _CurrentTags.Any(IsGroupTag);

        var groupTags = GetGroupTags();

        foreach (var tag in groupTags)
        {
            if (!_TagSchemas.TryGetValue(tag, out List<clsSchemaXAML>? value))
                continue;

            // Drops the first character, the "#": "#Site" gives the group name "Site".
            var groupName = tag.Tag[^(tag.Tag.Length - 1)..];

            var group = new XamlSchemaGroup(groupName)
            {
                AreItemsVisible = true,
                IsHeaderVisible = true,
                TagHelper = tag
            };

            foreach (var schemaAsXamlSchemaItem in value.OrderBy(x => x.sName).Select(x => new XamlSchemaItem(x)))
            {
                group.GroupItems.Add(schemaAsXamlSchemaItem);
            }

            _TagGroups.Add(tag, group);
            _Groups.Add(group);
        }
    }

    /// <summary>
    /// Plain tags are skipped. For a "#" tag, the schema is appended to the existing group unless
    /// an item for it is already there; otherwise a new group named without the "#" is created and
    /// registered in both _TagGroups and _Groups.
    /// </summary>
    private void AddOrUpdateGroupForSchema(clsSchemaXAML schema, TagHelper tagHelper)
    {
        if (!IsGroupTag(tagHelper))
            return;

        HasAnyGroupTag = true;

        if (_TagGroups.TryGetValue(tagHelper, out XamlSchemaGroup? group))
        {
            if (group.GroupItems.Any(x => x.XamlSchema.Equals(schema)))
                return;

            group.GroupItems.Add(new XamlSchemaItem(schema));
        }
        else
        {
            var groupName = tagHelper.Tag[^(tagHelper.Tag.Length - 1)..];

            group = new XamlSchemaGroup(groupName)
            {
                IsHeaderVisible = true,
                AreItemsVisible = true,
                TagHelper = tagHelper
            };

            group.GroupItems.Add(new XamlSchemaItem(schema));

            _TagGroups.Add(tagHelper, group);
            _Groups.Add(group);
        }
    }

    #endregion
}
