/*
 * Holds either a list of files to create or a single error as a OneOf union; implicit conversions
 * wrap either value, and the explicit casts read AsT0 or AsT1, which throw when the other case is
 * held.
 */
using OneOf;
using OneOf.Types;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Packages.ProjectBuilder;

[GenerateOneOf]
public class ProjectContentEvaluationResults : OneOfBase<List<FileToCreate>, Error<ErrorData>>
{
    public ProjectContentEvaluationResults(OneOf<List<FileToCreate>, Error<ErrorData>> input) : base(input)
    {
    }

    public static implicit operator ProjectContentEvaluationResults(List<FileToCreate> value) => new(value);

    public static explicit operator List<FileToCreate>(ProjectContentEvaluationResults result) => result.AsT0;

    public static implicit operator ProjectContentEvaluationResults(Error<ErrorData> value) => new(value);

    public static explicit operator Error<ErrorData>(ProjectContentEvaluationResults result) => result.AsT1;
}
