/*
 * Result of extracting a package: the extraction directory with its parsed package info, or an
 * error.
 */
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.ContentLoader;

[GenerateOneOf]
public partial class PackageExtractionResult : OneOfBase<PackageExtraction, Error<ErrorData>>;

public record PackageExtraction(DirectoryInfo Location, clsPaketBeschreibung PackageInfo);
