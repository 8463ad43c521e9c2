/*
 * Declares Try-pattern parsing of text lines into a version history; the out collection is
 * non-null whenever the method returns true.
 */
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using SiMon_Common.Packages.Models;

namespace SiMon_Common.Packages.Contracts
{
    public interface IVersionFileParser
    {
        bool TryParse(IEnumerable<string> fileLines, [NotNullWhen(true)] out VersionHistoryCollection parsedCollection);
    }
}
