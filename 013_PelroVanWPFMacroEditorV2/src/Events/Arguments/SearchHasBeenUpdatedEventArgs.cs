/*
 * Search event data that can be built only through two factory methods. Search carries a term and
 * a SearchType, and Reset marks the search as cleared. The constructors are private, so every
 * instance takes one of these two shapes.
 */
using PelroVan.WPF.MacroEditorV2.Enums;
using System;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class SearchHasBeenUpdatedEventArgs : EventArgs
    {
        private SearchHasBeenUpdatedEventArgs(string searchTerm, SearchType searchType)
        {
            this.SearchTerm = searchTerm;

            this.SearchType = searchType;
        }

        private SearchHasBeenUpdatedEventArgs(SearchEventType searchEventType) 
        {
            this.SearchEventType = searchEventType;
        }

        /// <summary>
        /// Leaves SearchEventType at its enum default; only Reset sets it. A null term is stored as
        /// null, replacing the empty default.
        /// </summary>
        public static SearchHasBeenUpdatedEventArgs Search(string searchTerm, SearchType searchType) 
            => new SearchHasBeenUpdatedEventArgs(searchTerm, searchType);

        /// <summary>
        /// A reset keeps SearchTerm as the empty string and SearchType at its default value.
        /// </summary>
        public static SearchHasBeenUpdatedEventArgs Reset() 
            => new SearchHasBeenUpdatedEventArgs(SearchEventType.Reset);

        public SearchEventType SearchEventType { get; }

        public SearchType SearchType { get; }

        public string SearchTerm { get; } = string.Empty;
    }
}
