/*
 * Result types for one parsed version-file line, with a OneOf union letting callers switch over
 * comment, version and unknown lines.
 */
using OneOf;

namespace SiMon_Common.Packages.Services;

record VersionLineResult(string Line);
record CommentLine(string Line, string Comment) : VersionLineResult(Line);
record VersionLine(string Line, Version Version) : VersionLineResult(Line);
record UnknownLine(string Line) : VersionLineResult(Line);

[GenerateOneOf]
partial class ParsedLineResult : OneOfBase<CommentLine, VersionLine, UnknownLine>
{
}
