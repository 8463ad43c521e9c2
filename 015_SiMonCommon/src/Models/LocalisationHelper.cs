using System.Globalization;
using CommunityToolkit.Mvvm.ComponentModel;

namespace SiMon_Common.Models
{
    /// <summary>
    /// Helper class to display available translations
    /// Only to be used for localising default messages
    /// </summary>
    public class LocalisationHelper : ObservableObject
    {
        /// <summary>
        /// Full description of the language
        /// </summary>
        public string Description { get; }

        /// <summary>
        /// Unique identifier needed to create a culture info object
        /// </summary>
        public string LocalisationIdentifier { get; }

        /// <summary>
        /// Type of translation
        /// </summary>
        public SiMon_Classes.LocalisationType LocalisationType { get; }

        /// <summary>
        /// Whether it is the default translation or not
        /// </summary>
        public bool IsDefault { get; }

        public LocalisationHelper(string description, string localisationIdentifier, SiMon_Classes.LocalisationType type, bool isDefault = false)
        {
            Description = description;
            LocalisationIdentifier = localisationIdentifier;
            LocalisationType = type;
            IsDefault = isDefault;
        }

        /// <summary>
        /// Cached culture info to avoid recreating it on every call.
        /// </summary>
        private CultureInfo _CachedCultureInfo = null;

        /// <summary>
        /// Create a culture info object from the given identifier - needed to retrieve translation resource
        /// </summary>
        /// <returns>CultureInfo object</returns>
        public CultureInfo CreateCultureInfo()
        {
            // The culture is built on the first call, and that same instance is returned
            // afterwards. LocalisationIdentifier is get-only, so the cache cannot go out of date.
            // An unknown identifier throws CultureNotFoundException and caches nothing, so every
            // later call throws again. Callers share the instance.
            return _CachedCultureInfo ??= new CultureInfo(LocalisationIdentifier);
        }
    }
}
