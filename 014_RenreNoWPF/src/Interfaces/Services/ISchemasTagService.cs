/*
 * Declares tag bookkeeping for XAML schemas. Tags can be rebuilt for all schemas or for one,
 * checked per schema, used to test whether a schema matches the current tag selection, and
 * grouped. TagSelectionChanged is declared with a TagHelper payload.
 */
using SiMon_Classes;
using RenreNo.WPF.Models;
using System.Collections.Generic;

namespace RenreNo.WPF.Interfaces.Services
{
    public interface ISchemasTagService
    {
        bool HasAnySchemaTags { get; }
        bool HasAnyGroupTag { get; }
        event System.EventHandler<TagHelper> TagSelectionChanged;
        void UpdateAllTags();
        void UpdateTagsForSchema(clsSchemaXAML schema);
        bool HasSchemaTag(clsSchemaXAML schema, string tag);
        bool IsSchemaSelectedByTags(clsSchemaXAML schema);
        List<TagHelper> GetTags(bool includeGroupTags = true);
        List<TagHelper> GetSelectedTags(bool includeGroupTags = true);
        List<TagHelper> GetGroupTags();
        List<clsSchemaXAML> GetSchemasWithoutGroupTags();
        List<XamlSchemaGroup> GetGroups();
        void CleanTagsAndGroups();
    }
}
