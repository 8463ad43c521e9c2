using OneOf;
using OneOf.Types;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.CacheUpdate;

/// <summary>
/// One of the result options for the <see cref="SiMon_Common.Packages.Contracts.ICacheUpdateService.UpdateCache"/> call.
/// </summary>
[GenerateOneOf]
public partial class CacheUpdateResults : OneOfBase<Success<CacheUpdateReport>, Error<ErrorData>>;
