/*
 * Carries errors for the storage provider's Errors event. The constructor and both factories copy
 * the given errors into Errors, which starts empty and is never replaced.
 */
using System;
using System.Collections.Generic;

using SiMon_Common.Models;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.ReturnValues;
using SiMon_Classes;

using OneOf.Types;

namespace SiMon_Common.Packages.PackageStorage;

public class PackageErrorEventArgs : EventArgs
{
    public List<Error<ErrorData>> Errors { get; } = new List<Error<ErrorData>>();

    public PackageErrorEventArgs() { }
    public PackageErrorEventArgs(IEnumerable<Error<ErrorData>> errors)
    {
        Errors.AddRange(errors);
    }

    public static PackageErrorEventArgs FromError(Error<ErrorData> error)
        => new PackageErrorEventArgs(new[] { error });

    public static PackageErrorEventArgs FromErrors(IEnumerable<Error<ErrorData>> errors)
        => new PackageErrorEventArgs(errors);
}
