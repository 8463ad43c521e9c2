/*
 * Immutable triple of schema name, replaced text and include kind, fixed once by the constructor
 * and read-only afterwards.
 */
using SiMon_Classes;

namespace SiMon_Common.Models
{
    public class IncludeData
    {
        public string SchemaName { get; }
        public string Replaces { get; }
        public IncludeType IncludeType { get; }

        /// <summary>
        /// Arguments are stored exactly as passed, with no null checks.
        /// </summary>
        public IncludeData(string schemaName, string replaces, IncludeType includeType)
        {
            this.SchemaName = schemaName;
            this.Replaces = replaces;
            this.IncludeType = includeType;
        }
    }
}
