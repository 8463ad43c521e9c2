namespace SiMon_Common.Models;

/// <summary>
/// One ProjectReference of a project file: the path of its Include attribute.
/// </summary>
public record ProjectReferenceInfo(string Include);
