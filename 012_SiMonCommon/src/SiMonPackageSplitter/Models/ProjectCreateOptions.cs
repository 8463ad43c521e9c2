/*
 * Holds two project-creation flags, plus a result type that is either a project builder result or
 * an error.
 */
using OneOf;
using OneOf.Types;
using SiMon_Common.Packages.FileBuilder;
using SiMon_Common.ReturnValues;

namespace SiMonPackageSplitter.Models;

public class ProjectCreateOptions
{
    public bool OverwriteIfExists { get; set; }
    public bool SkipExistingFiles { get; set; }

}

[GenerateOneOf]
public partial class ProjectCreateResult : OneOfBase<ProjectBuilderResult, Error<ErrorData>>
{
}
