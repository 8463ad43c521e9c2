using OneOf;
using OneOf.Types;
using SiMon_Common.Packages.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.ContentLoader;

[GenerateOneOf]
public partial class PackageContentLoaderResult : OneOfBase<PackageImportContainer, Error<ErrorData>>;
