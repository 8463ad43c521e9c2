/*
 * Maps each version history entry to a PMVersionHistory, copying Version and Comments. Select is
 * lazy, so the mapping runs again on every enumeration.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;
using System;
using System.Collections.Generic;
using System.Linq;

namespace SiMon_Common.Packages.Utility
{
    public static class VersionHistoryMapper
    {
        internal static IEnumerable<PMVersionHistory> ToPackageDescriptionType(this VersionHistoryCollection collection) =>
            collection.Select(x => new PMVersionHistory { Version = x.Version, Comments = x.Comments });
    }
}
