using OneOf;
using OneOf.Types;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Models;

/// <summary>
/// For each macro template name, the installed packages that supply it; or the storage error.
/// </summary>
[GenerateOneOf]
public partial class MacroTemplatePackageResult : OneOfBase<Dictionary<string, List<InstalledPackage>>, Error<ErrorData>>;
