/*
 * Holds either one file to create or an error as a OneOf union; implicit conversions let
 * evaluation methods return either value directly, and the explicit casts read AsT0 or AsT1, which
 * throw when the other case is held.
 */
using OneOf;
using OneOf.Types;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.ProjectBuilder;

[GenerateOneOf]
public class ProjectContentEvaluationResult : OneOfBase<FileToCreate, Error<ErrorData>>
{
    public ProjectContentEvaluationResult(OneOf<FileToCreate, Error<ErrorData>> input) : base(input)
    {
    }

    public static implicit operator ProjectContentEvaluationResult(FileToCreate value) => new(value);

    public static explicit operator FileToCreate(ProjectContentEvaluationResult result) => result.AsT0;

    public static implicit operator ProjectContentEvaluationResult(Error<ErrorData> value) => new(value);

    public static explicit operator Error<ErrorData>(ProjectContentEvaluationResult result) => result.AsT1;
}
