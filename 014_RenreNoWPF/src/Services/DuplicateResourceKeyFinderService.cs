/*
 * Reports resource keys that are declared more than once in the global XAML and Xamarin resource
 * schemas held in the cache. Each public method looks up its schema by exact name and returns
 * NoDuplicates if the schema is absent. Otherwise it scans the schema's XAML text with
 * FindDuplicateKeys.
 */
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace RenreNo.WPF.Services
{
    public class DuplicateResourceKeyFinderService : IDuplicateResourceKeyFinderService
    {
        private readonly clsCacheBase _Cache;
        private readonly string _XamlResourceSchemaName = "_GlobalResources";
        private readonly string _XamarinResourceSchemaName = "_GlobalResources_Xamarin";

        public DuplicateResourceKeyFinderService(clsCacheBase cache)
        {
            _Cache = cache;
        }

        public DuplicateKeyFinderResult FindDuplicateXamlKeys()
        {
            var schema = _Cache.CachedSchemaXAML.FirstOrDefault(x => x.sName.Equals(_XamlResourceSchemaName));
            if (schema is null)
                return DuplicateKeyFinderResult.NoDuplicates;
            var valueString = schema.bXAML;
            return FindDuplicateKeys(valueString);
        }

        public DuplicateKeyFinderResult FindDuplicateXamarinKeys()
        {
            var schema = _Cache.CachedSchemaXAML.FirstOrDefault(x => x.sName.Equals(_XamarinResourceSchemaName));
            if (schema is null)
                return DuplicateKeyFinderResult.NoDuplicates;
            var valueString = schema.bXAML;
            return FindDuplicateKeys(valueString);
        }

        /// <summary>
        /// Captures only x:Key values made of letters, digits, underscores and dots. Keys
        /// containing any other character are not matched, so they are never reported.
        /// </summary>
        private static readonly Regex _KeyFinderRegex = new Regex(@"x:Key=\""([A-Za-z0-9_\.]+)\""");

        internal static DuplicateKeyFinderResult FindDuplicateKeys(string valueString)
        {
            var matches = _KeyFinderRegex.Matches(valueString);
            if (matches.Count == 0)
                return DuplicateKeyFinderResult.NoDuplicates;

            // keysFound records each key the first time it appears, and duplicateKeys collects
            // each repeated key once. For keys A, B, A, A the result is just A.
            var keysFound = new HashSet<string>();
            var duplicateKeys = new HashSet<string>();
            foreach (var match in matches.OfType<Match>())
            {
                if (match is null)
                    continue;
                if (match.Groups is null)
                    continue;
                if (match.Groups.Count < 2)
                    continue;
                var key = match.Groups[1].Value;
                if (keysFound.Contains(key))
                {
                    if (!duplicateKeys.Contains(key))
                        duplicateKeys.Add(key);
                }
                else
                {
                    keysFound.Add(key);
                }
            }
            // The order of the keys comes from HashSet enumeration, not from their position in the
            // text.
            return new DuplicateKeyFinderResult(duplicateKeys.ToList());
        }
    }
}
