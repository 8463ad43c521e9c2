/*
 * The flag values are powers of two, so both preferences combine as 3.
 */
using System;

namespace SiMon_Common.Packages.MultiplePackages;

[Flags]
public enum ResolveDependencyMethod
{
    None = 0,
    PreferSameLocation = 1,
    HighestVersionFirst = 2,
}
