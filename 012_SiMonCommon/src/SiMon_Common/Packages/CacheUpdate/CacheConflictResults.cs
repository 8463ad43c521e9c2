using OneOf.Types;
using OneOf;
using SiMon_Common.Packages.Conflicts;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.CacheUpdate;
/// <summary>
/// One of the result options for the <see cref="SiMon_Common.Packages.Contracts.ICacheUpdateService.CheckForConflicts"/> call.
/// </summary>
[GenerateOneOf]
public partial class CacheConflictResults : OneOfBase<ConflictCollection, Error<ErrorData>>;
