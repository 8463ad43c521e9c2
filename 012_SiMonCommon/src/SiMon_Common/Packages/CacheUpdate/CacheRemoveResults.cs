using OneOf.Types;
using OneOf;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.CacheUpdate;

/// <summary>
/// One of the result options for the <see cref="SiMon_Common.Packages.Contracts.ICacheUpdateService.RemoveFromCache"/> call.
/// </summary>
[GenerateOneOf]
public partial class CacheRemoveResults : OneOfBase<Success<CacheRemoveReport>, Error<ErrorData>>;
